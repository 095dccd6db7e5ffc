/*
 * Names the objective formulations that OptiModel can build; UserDefined means the objective was
 * assigned directly.
 */
using ASquared.SymbolicMath;
using ASquared.ModelOptimization;
using Melvorix.Modsim.ModsimModel;
using ASquared;

namespace iwpm.optimization
{
    public enum ObjectiveFormulation
    {
        UserDefined,
        HydroTargets,
        Lagrangian,
        EnvVsHydro,
        TwoBusSystem
    }
}
