// Stand-in for the Azure Mobile Apps client's table queries (not served by any registry),
// written for this project. A query reads the rows of its local table and applies its LINQ
// expressions in memory: the Where filters first, then the orderings, then Skip and Take, as a
// database would.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;

namespace Microsoft.WindowsAzure.MobileServices
{
    public interface IMobileServiceTableQuery<T>
    {
        IMobileServiceTableQuery<T> Where(Expression<Func<T, bool>> predicate);

        IMobileServiceTableQuery<T> OrderBy<TKey>(Expression<Func<T, TKey>> keySelector);

        IMobileServiceTableQuery<T> OrderByDescending<TKey>(Expression<Func<T, TKey>> keySelector);

        IMobileServiceTableQuery<T> ThenBy<TKey>(Expression<Func<T, TKey>> keySelector);

        IMobileServiceTableQuery<T> ThenByDescending<TKey>(Expression<Func<T, TKey>> keySelector);

        IMobileServiceTableQuery<TResult> Select<TResult>(Expression<Func<T, TResult>> selector);

        IMobileServiceTableQuery<T> Skip(int count);

        IMobileServiceTableQuery<T> Take(int count);

        Task<List<T>> ToListAsync();

        Task<IEnumerable<T>> ToEnumerableAsync();
    }

    /// <summary>
    /// The back end sends a whole table in one answer, so the page size is not used.
    /// </summary>
    public class PullOptions
    {
        public int MaxPageSize { get; set; }
    }

    /// <summary>
    /// Each method returns a new query and leaves this one as it was.
    /// </summary>
    internal class MobileServiceTableQuery<T> : IMobileServiceTableQuery<T>
    {
        readonly Func<IEnumerable<T>> source;
        readonly List<Func<T, bool>> filters;
        readonly List<Func<IEnumerable<T>, bool, IOrderedEnumerable<T>>> orderings;
        readonly int skip;
        readonly int take;

        internal MobileServiceTableQuery(Func<IEnumerable<T>> source)
            : this(source, new List<Func<T, bool>>(), new List<Func<IEnumerable<T>, bool, IOrderedEnumerable<T>>>(), 0, -1)
        {
        }

        MobileServiceTableQuery(Func<IEnumerable<T>> source, List<Func<T, bool>> filters,
            List<Func<IEnumerable<T>, bool, IOrderedEnumerable<T>>> orderings, int skip, int take)
        {
            this.source = source;
            this.filters = filters;
            this.orderings = orderings;
            this.skip = skip;
            this.take = take;
        }

        public IMobileServiceTableQuery<T> Where(Expression<Func<T, bool>> predicate)
        {
            List<Func<T, bool>> more = new List<Func<T, bool>>(filters);
            more.Add(NullSafe.Compile(predicate));
            return new MobileServiceTableQuery<T>(source, more, orderings, skip, take);
        }

        public IMobileServiceTableQuery<T> OrderBy<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return Order(keySelector, false);
        }

        public IMobileServiceTableQuery<T> OrderByDescending<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return Order(keySelector, true);
        }

        public IMobileServiceTableQuery<T> ThenBy<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return Order(keySelector, false);
        }

        public IMobileServiceTableQuery<T> ThenByDescending<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return Order(keySelector, true);
        }

        public IMobileServiceTableQuery<TResult> Select<TResult>(Expression<Func<T, TResult>> selector)
        {
            Func<T, TResult> select = NullSafe.Compile(selector);
            return new MobileServiceTableQuery<TResult>(() => Run().Select(select));
        }

        public IMobileServiceTableQuery<T> Skip(int count)
        {
            return new MobileServiceTableQuery<T>(source, filters, orderings, skip + count, take < 0 ? take : Math.Max(0, take - count));
        }

        public IMobileServiceTableQuery<T> Take(int count)
        {
            return new MobileServiceTableQuery<T>(source, filters, orderings, skip, take < 0 ? count : Math.Min(take, count));
        }

        public Task<List<T>> ToListAsync()
        {
            return Task.Run(() => Run().ToList());
        }

        public Task<IEnumerable<T>> ToEnumerableAsync()
        {
            return Task.Run(() => (IEnumerable<T>)Run().ToList());
        }

        /// <summary>
        /// The rows among the given ones that pass every Where filter.
        /// </summary>
        internal IEnumerable<T> Filter(IEnumerable<T> rows)
        {
            foreach (Func<T, bool> filter in filters)
            {
                rows = rows.Where(filter);
            }
            return rows;
        }

        IEnumerable<T> Run()
        {
            IEnumerable<T> rows = Filter(source());
            for (int i = 0; i < orderings.Count; i++)
            {
                rows = orderings[i](rows, i > 0);
            }
            if (skip > 0)
            {
                rows = rows.Skip(skip);
            }
            if (take >= 0)
            {
                rows = rows.Take(take);
            }
            return rows;
        }

        IMobileServiceTableQuery<T> Order<TKey>(Expression<Func<T, TKey>> keySelector, bool descending)
        {
            Func<T, TKey> key = NullSafe.Compile(keySelector);
            // Text sorts by its characters' codes, as SQLite sorts it.
            IComparer<TKey> comparer = typeof(TKey) == typeof(string) ? (IComparer<TKey>)StringComparer.Ordinal : Comparer<TKey>.Default;
            List<Func<IEnumerable<T>, bool, IOrderedEnumerable<T>>> more = new List<Func<IEnumerable<T>, bool, IOrderedEnumerable<T>>>(orderings);
            more.Add((rows, then) => then
                ? ((IOrderedEnumerable<T>)rows).CreateOrderedEnumerable(key, comparer, descending)
                : (descending ? rows.OrderByDescending(key, comparer) : rows.OrderBy(key, comparer)));
            return new MobileServiceTableQuery<T>(source, filters, more, skip, take);
        }
    }

    /// <summary>
    /// Compiles a lambda so that a method call or member read on a null object gives the default
    /// value (null, false, 0) instead of throwing, the way SQL treats a NULL column: a row whose
    /// HZ_Unit is null simply does not match u.HZ_Unit.ToUpper() == "X".
    /// </summary>
    internal class NullSafe : ExpressionVisitor
    {
        internal static TDelegate Compile<TDelegate>(Expression<TDelegate> lambda)
        {
            return ((Expression<TDelegate>)new NullSafe().Visit(lambda)).Compile();
        }

        protected override Expression VisitMember(MemberExpression node)
        {
            Expression target = Visit(node.Expression);
            return Guard(target, node.Type, value => node.Update(value));
        }

        protected override Expression VisitMethodCall(MethodCallExpression node)
        {
            Expression target = Visit(node.Object);
            IEnumerable<Expression> arguments = Visit(node.Arguments);
            return Guard(target, node.Type, value => node.Update(value, arguments));
        }

        static Expression Guard(Expression target, Type type, Func<Expression, Expression> use)
        {
            if (target == null || target.Type.IsValueType || target is ConstantExpression || type == typeof(void))
            {
                return use(target);
            }

            // The object is read once into a variable, then used only when it is not null.
            ParameterExpression value = Expression.Variable(target.Type);
            return Expression.Block(type, new[] { value },
                Expression.Assign(value, target),
                Expression.Condition(Expression.ReferenceEqual(value, Expression.Constant(null)), Expression.Default(type), use(value)));
        }
    }
}
