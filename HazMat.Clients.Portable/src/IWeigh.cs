/*
 * Declares an asynchronous weighing with given HZP_Scales, yielding a Msg_Action.
 */
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Clients.Portable
{
    public interface IWeigh
    {
        Task<Msg_Action> Weigh(HZP_Scales scales);
    }
}
