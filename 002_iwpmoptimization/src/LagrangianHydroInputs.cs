/*
 * Holds the settings for a Lagrangian hydropower run and converts them to and from a five-line
 * text form. A settings string can be assigned directly to this type, and ToString writes the
 * values back in the same layout.
 */
using System;
using System.Linq;

namespace iwpm.optimization
{
    public class LagrangianHydroInputs
    {
        /// <summary>
        /// Kept as the raw line, so unit names inside it stay separated by '|' and are not split
        /// here.
        /// </summary>
        public string dispatchableUnits;
        public string nondispatchableUnits;
        public double weight_hydro;
        public double[] initialLambdas;
        public double[] initialMus;

        public static implicit operator LagrangianHydroInputs(string s)
        {
            // Blank lines are dropped before counting, so each of the five lines must be
            // non-empty. For example, "A|B\nC\n0.5\n1 2\n3" gives dispatchable "A|B", weight 0.5,
            // lambdas [1, 2] and mus [3].
            string[] args = s.Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            if (args.Length != 5) throw new Exception("OptiLagrangian inputs are not correctly specified. The string needs "+
                "to have the following format: \ndispatchableUnits (unit names sep. by '|')\nnondispatchableUnits (unit names sep. by '|')"+
                "\nweight_hydro (double)" +
                "\ninitialLambdas (double[])\ninitialMus (double[])");
            LagrangianHydroInputs inputs = new LagrangianHydroInputs();
            inputs.dispatchableUnits = args[0];
            inputs.nondispatchableUnits = args[1];
            inputs.weight_hydro = double.Parse(args[2]);
            inputs.initialLambdas = Array.ConvertAll(args[3].Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries),
                elem => double.Parse(elem));
            inputs.initialMus = Array.ConvertAll(args[4].Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries),
                elem => double.Parse(elem));
            return inputs;
        }

        public override string ToString()
        {
            // Emits the layout the conversion reads, with array elements separated by single
            // spaces. Numbers are written and parsed with the current culture, so the text
            // round-trips only under the same culture settings.
            return this.dispatchableUnits + "\n" + 
                   this.nondispatchableUnits + "\n" +
                   this.weight_hydro + "\n" +
                   string.Join(" ", Array.ConvertAll(this.initialLambdas, elem=>elem.ToString()))+"\n"+
                   string.Join(" ", Array.ConvertAll(this.initialMus, elem => elem.ToString()));
        }
    }
}
