/*
 * Lets an object raise debug message events that a listener can write out.
 */
using System;

using ASquared;

namespace iwpm.optimization
{
    public interface IHydroDebuggable
    {
        event EventHandler<Melvorix.Modsim.ModsimModel.MessageEventArgs> WritingDebug;
    }
}
