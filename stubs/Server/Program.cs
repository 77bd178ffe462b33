// The replacement for the init (sign-in) service and the mobile table back end, written for this
// project. One ASP.NET Core program on Kestrel answers both:
//   GET    api/initHaz               sign-in: the user from the encrypted headers, as HZT_Users
//   GET    tables/{table}            every row of the table
//   POST   tables/{table}            insert, or replace the row with the same id (201)
//   PATCH  tables/{table}/{id}       merge into the row (200), 404 when the id is unknown
//   DELETE tables/{table}/{id}       remove the row (204), 404 when the id is unknown
// Start: dotnet run --project stubs/Server -- --urls http://127.0.0.1:5080 [--data DIR] [--seed FILE]
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HazMat.Stubs.Server
{
    public class Program
    {
        /// <summary>
        /// The key of the message the sign-in page shows for a bad user or password; the page
        /// reads the body of a 400 answer as a resource key.
        /// </summary>
        const string BadSignIn = "Invalid_User_ID_or_Password";

        static TableStore store;

        public static void Main(string[] args)
        {
            var builder = WebApplication.CreateBuilder(args);
            var root = builder.Environment.ContentRootPath;
            var dataFolder = Path.GetFullPath(builder.Configuration["data"] ?? Path.Combine(root, "data"));
            var seedFile = builder.Configuration["seed"];
            if (seedFile == null)
            {
                // The seed beside the project, else the copy in the build output.
                seedFile = Path.Combine(root, "seed.json");
                if (!File.Exists(seedFile))
                {
                    seedFile = Path.Combine(AppContext.BaseDirectory, "seed.json");
                }
            }
            store = new TableStore(dataFolder, seedFile);

            var app = builder.Build();
            app.Logger.LogInformation("Data folder: {DataFolder}", dataFolder);

            app.MapGet("/api/initHaz", (HttpContext context) => SignIn(context));
            app.MapGet("/api/changeLocation", (HttpContext context) => ChangeLocation(context));
            app.MapGet("/tables/{table}", (HttpContext context, string table) => GetRows(context, table));
            app.MapPost("/tables/{table}", (HttpContext context, string table) => PostRow(context, table));
            app.MapMethods("/tables/{table}/{id}", new[] { "PATCH" }, (HttpContext context, string table, string id) => PatchRow(context, table, id));
            app.MapDelete("/tables/{table}/{id}", (HttpContext context, string table, string id) => DeleteRow(context, table, id));

            app.Run();
        }

        /// <summary>
        /// Headers: Authent = Encrypt(user + ":" + Encrypt(password, iv), iv) and iv = Base64 of
        /// the IV. The sign-in page calls twice: first on the init address, then on the sync
        /// address with the user's InstallationCode (and ZUMO-API-VERSION). Both are the same
        /// address here, so a call that carries either header is taken as the second one and its
        /// InstallationCode must be the user's.
        /// </summary>
        static IResult SignIn(HttpContext context)
        {
            var headers = context.Request.Headers;
            var row = SignedInUser(headers);
            if (row == null)
            {
                return Results.BadRequest(BadSignIn);
            }

            if (headers.ContainsKey("InstallationCode") || headers.ContainsKey("ZUMO-API-VERSION"))
            {
                if (headers["InstallationCode"].ToString() != (string)row["HZ_InstallationCode"])
                {
                    return Results.Unauthorized();
                }
            }

            store.GiveDeviceIDs(headers["DeviceID"].ToString(), (string)row["HZ_InstallationCode"]);

            var user = row.ToObject<HZT_Users>();
            user.HZ_Password = null;
            user.iv = null;
            user.HZ_SyncAddress = context.Request.Scheme + "://" + context.Request.Host + context.Request.PathBase + "/";
            user.ServerUTCDateTime = DateTime.UtcNow;
            return Json(JsonConvert.SerializeObject(user), 200);
        }

        /// <summary>
        /// The set site and zone page's report (signed in as for api/initHaz, with its
        /// InstallationCode, Site and Zone headers): the user's site and zone are kept.
        /// </summary>
        static IResult ChangeLocation(HttpContext context)
        {
            var headers = context.Request.Headers;
            var row = SignedInUser(headers);
            if (row == null || headers["InstallationCode"].ToString() != (string)row["HZ_InstallationCode"])
            {
                return Results.Unauthorized();
            }
            store.SetUserLocation(row, headers["Site"].ToString(), headers["Zone"].ToString());
            return Json("{}", 200);
        }

        /// <summary>
        /// The user whose name and password the Authent and iv headers carry, or null.
        /// </summary>
        static JObject SignedInUser(IHeaderDictionary headers)
        {
            string userName = null;
            string password = null;
            try
            {
                var iv = Convert.FromBase64String(headers["iv"].ToString());
                var plain = Crypto.Decrypt(headers["Authent"].ToString(), ref iv);
                var colon = plain.IndexOf(':');
                if (colon > 0)
                {
                    userName = plain.Substring(0, colon);
                    password = Crypto.Decrypt(plain.Substring(colon + 1), ref iv);
                }
            }
            catch (Exception)
            {
                userName = null;
            }

            var row = userName == null ? null : store.FindUser(userName);
            return row == null || (string)row["HZ_Password"] != password ? null : row;
        }

        /// <summary>
        /// Table requests carry the installation code of a known user, or get 401.
        /// </summary>
        static IResult Check(HttpContext context, string table)
        {
            if (!store.IsInstallationCode(context.Request.Headers["InstallationCode"].ToString()))
            {
                return Results.Unauthorized();
            }
            if (!TableStore.IsTableName(table))
            {
                return Results.NotFound();
            }
            return null;
        }

        static IResult GetRows(HttpContext context, string table)
        {
            return Check(context, table) ?? Json(store.GetAll(table).ToString(Formatting.None), 200);
        }

        static async Task<IResult> PostRow(HttpContext context, string table)
        {
            var refused = Check(context, table);
            if (refused != null)
            {
                return refused;
            }
            var row = await ReadObject(context);
            if (row == null)
            {
                return Results.BadRequest("A JSON object is expected");
            }
            return Json(store.Upsert(table, row).ToString(Formatting.None), 201);
        }

        static async Task<IResult> PatchRow(HttpContext context, string table, string id)
        {
            var refused = Check(context, table);
            if (refused != null)
            {
                return refused;
            }
            var changes = await ReadObject(context);
            if (changes == null)
            {
                return Results.BadRequest("A JSON object is expected");
            }
            var row = store.Merge(table, id, changes);
            return row == null ? Results.NotFound() : Json(row.ToString(Formatting.None), 200);
        }

        static IResult DeleteRow(HttpContext context, string table, string id)
        {
            return Check(context, table) ?? (store.Delete(table, id) ? Results.NoContent() : Results.NotFound());
        }

        /// <summary>
        /// Reads the request body as one JSON object; anything else gives null.
        /// </summary>
        static async Task<JObject> ReadObject(HttpContext context)
        {
            string body;
            using (var reader = new StreamReader(context.Request.Body, Encoding.UTF8))
            {
                body = await reader.ReadToEndAsync();
            }
            try
            {
                using (var json = new JsonTextReader(new StringReader(body)))
                {
                    return TableStore.ReadJson(json) as JObject;
                }
            }
            catch (JsonException)
            {
                return null;
            }
        }

        static IResult Json(string json, int status)
        {
            return Results.Content(json, "application/json", Encoding.UTF8, status);
        }
    }
}
