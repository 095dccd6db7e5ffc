/*
 * Named kinds of network node and of run time step, each member with an explicitly fixed integer
 * value.
 */
namespace Melvorix.Modsim.ModsimModel
{
    public enum NodeTypes
    {
        Undefined = 5,
        Sink = 4,
        Demand = 3,
        NonStorage = 2,
        Reservoir = 1,
    }
    public enum ModsimRunTimeStep
    {
        Monthly = 0,
        Weekly = 1,
        Daily = 2,
        TenDays = 4,
        FiveDays = 5,
    }
}
