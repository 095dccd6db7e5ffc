/*
 * Optimizes a Modsim network against a two-bus power grid. Setup copies the source xy file to a
 * new path, reloads the copy, assigns one hydropower target to the left bus and three to the
 * right, and sets hydro link costs from the hydro weight. It then wraps everything in a
 * TwoBusSystem objective solved by a ConditionalGradientSolver. Solve clears the error flag, runs
 * Setup and times only the solver. Each Converged event appends a CSV row of target energies and
 * bus values to a log opened beside the model file. ToString and FromString convert the seven
 * constructor values to a tab-separated line and back.
 */
using ASquared.ModelOptimization;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using System;
using System.IO;
using System.Diagnostics;
using System.Text;

namespace iwpm.optimization
{
    public partial class GrandCouleeTestBus : IScenarioSolvable
    {
        /// <summary>
        /// A string array because Split takes string[]; ToString joins with its first element.
        /// </summary>
        public static string[] Delimiter = { "\t" };

        /// <summary>
        /// Setup reads these values, so changes made through Tolerance and MaxIterations take
        /// effect on the next Solve. Without such changes the defaults 1 and 100 are used.
        /// </summary>
        int _tolerance = 1, _maxIterations = 100;
        bool _errorOccurred = false;
        Model _model;
        string _name;
        string _xyfile, _newxyfile, _leftPowDevsFile, _rightPowDevsFile;
        double _hydroWeight, _maxPowerFlow;

        /// <summary>
        /// The order of targets in these arrays fixes the order of their columns in the power log.
        /// </summary>
        HydropowerTarget[] _left;
        HydropowerTarget[] _right;
        ConditionalGradientSolver _solver;
        OptiModel _optiModel;
        TwoBusSystem _grid;
        StreamWriter _sw = null;
        Stopwatch _sWatch = new Stopwatch();

        public int Tolerance { get { return _tolerance; } set { _tolerance = value; } }
        public int MaxIterations { get { return _maxIterations; } set { _maxIterations = value; } }
        public string Name { get { return _name; } }
        public bool ErrorOccurred { get { return _errorOccurred; } }
        public TimeSpan SolutionTime { get { return _sWatch.Elapsed; } }
        /// <summary>
        /// A public field rather than a property; writeLog also clears it when the log cannot be
        /// opened.
        /// </summary>
        public bool WriteLogFile = true;    // Change this to stop logging e.g., when running simulations

        public GrandCouleeTestBus( string name, string xyfile, string newxyfile, string leftPowDevsFile, string rightPowDevsFile, double hydroWeight, double maxPowerFlow )
        {
            _name = name;
            _xyfile = xyfile;
            _newxyfile = newxyfile;
            _leftPowDevsFile = leftPowDevsFile;
            _rightPowDevsFile = rightPowDevsFile;
            _hydroWeight = hydroWeight;
            _maxPowerFlow = maxPowerFlow;
        }

        private void Setup()
        {
            // Set up the model from the original xy file
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            XYFileReader.Read(_model, _xyfile);

            // Write out a new xy file
            string newpath = Path.GetDirectoryName( Path.GetFullPath( _newxyfile ) );
            if( !Directory.Exists( newpath ) )
                Directory.CreateDirectory( newpath );
            XYFileWriter.Write(_model, _newxyfile, XYFileWriter.CompressionLevelTypes.Extreme, OutputVersionType.Latest);

            // Open the new xy file
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            // writeLog later derives all its output paths from this reloaded model's fname.
            XYFileReader.Read(_model, _newxyfile);

            // Build our HydroTargets
            _left = new HydropowerTarget[] { _model.hydro.GetHydroTarget( "CHJ_Target" ) };
            // The left bus gets one target and the right bus three, giving 4 targets and 8 energy
            // columns in the log.
            _right = new HydropowerTarget[] { _model.hydro.GetHydroTarget( "GCL_GenTarget" ), _model.hydro.GetHydroTarget( "BNK_PumpTarget" ), _model.hydro.GetHydroTarget( "BNK_GenTarget" ) };

            // Set the iterative technique and the HydroLink costs
            _model.hydro.IterativeTechnique = IterativeSolutionTechnique.MaximizeMakeAvailableHydropower; 
            // The iterative technique and link costs are set before the OptiModel is built from
            // this model.
            _model.hydro.SetHydroLinkCosts( _hydroWeight );

            // Solve using a custom mapper that adds artificial constraints
            TwoBusSystemInputs inputs = new TwoBusSystemInputs( _model, _left, _right, _leftPowDevsFile, _rightPowDevsFile, _hydroWeight, _maxPowerFlow );
            _optiModel = new OptiModel( _model, ObjectiveFormulation.TwoBusSystem, inputs ); 
            // The cast matches ObjectiveFormulation.TwoBusSystem passed just above. writeLog reads
            // the bus deviations and power flows from _grid.
            _grid = (TwoBusSystem)_optiModel.objective;
            _model.maxit = _maxIterations;

            _solver = new ConditionalGradientSolver(_optiModel);
            _solver.Converged += new EventHandler(_solver_Converged);
            _solver.Tolerance = _tolerance;
            _solver.MaxIterations = _maxIterations;   
        }

        public void Solve()
        {
            // Cleared first so ErrorOccurred reflects only this run.
            _errorOccurred = false;

            try
            {
                Setup();

                _sWatch.Reset();
                _sWatch.Start();
                _solver.Solve();
            }
            catch (Exception e)
            {
                // Not rethrown; the failure is reported through the model's FireOnError and Solve
                // returns normally.
                _model.FireOnError(e.ToString());
            }
            finally
            {
                // On failure too the watch stops and the log closes, so the next Solve opens it again.
                _sWatch.Stop();
                if (_sw != null) _sw.Close();
                _sw = null;
            }
        }

        void _solver_Converged(object sender, EventArgs e)
        {
            writeLog();
        }

        void _model_OnMessage(string message)
        {
            Console.WriteLine(message);
        }

        void _model_OnModsimError(string message)
        {
            _errorOccurred = true;
            Console.WriteLine(message);
        }

        void writeLog()
        {
            if (!WriteLogFile) return;

            // Check the output stream for each iteration
            if( _sw == null )
            {
                try
                {
                    // Paths use a literal backslash, e.g. fname "C:\runs\bus.xy" gives
                    // "C:\runs\bus_power.csv", "C:\runs\bus_CGM.txt" and "C:\runs\bus_debug.csv".
                    string dir = Path.GetDirectoryName(Path.GetFullPath(_model.fname)) + "\\";
                    string basename = dir + Path.GetFileNameWithoutExtension(_model.fname);
                    _sw = new StreamWriter(basename + "_power.csv");

                    _solver.LogFile = basename + "_CGM.txt";
                    _optiModel.Debug(basename + "_debug.csv");

                    // The header has TimeStep, then two columns per target (8 for the 4 targets),
                    // then five bus columns: 14 in all. The row below must follow the same order.
                    _sw.WriteLine("TimeStep,"
                        + string.Join(",", Array.ConvertAll(_left, targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)"))
                        + "," + string.Join(",", Array.ConvertAll(_right, targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)"))
                        + ",Left Bus Deviation (MWh),Right Bus Deviation (MWh),Swing Pus Power (MW),Max Power Flow (MW),Calculated Power Flow (MW)");
                }
                catch (Exception exc)
                {
                    // The most likely cause is that an output file was opened, so notify the user and stop logging
                    WriteLogFile = false;
                    // WriteLogFile is now false, so later Converged events return at once instead
                    // of retrying the open.
                    Console.WriteLine("Exception occurred when attempting to open output power file. Is it open in another application?\n" + exc.ToString());
                    return;
                }
            }

            // Time step first, then energy and target for each left target and each right target,
            // then the five grid values, matching the header.
            StringBuilder sb = new StringBuilder( _model.mInfo.CurrentModelTimeStepIndex.ToString() + "," );
            sb.Append( string.Join(",", Array.ConvertAll( _left, targ => targ.Energy.ToString() + "," + targ.EnergyTarget.ToString() ) ) );
            sb.Append( "," );
            sb.Append(string.Join( ",", Array.ConvertAll( _right, targ => targ.Energy.ToString() + "," + targ.EnergyTarget.ToString() ) ) );
            sb.Append("," + _grid.LeftPowerDeviation.ToString());
            sb.Append("," + _grid.RightPowerDeviation.ToString());
            sb.Append("," + _grid.SwingBusPower.ToString());
            sb.Append("," + _grid.MaxPowerFlow.ToString());
            sb.Append("," + _grid.CalculatedPowerFlow.ToString());
            _sw.WriteLine(sb.ToString());
            // Flushed after each row, so the file already holds every finished iteration if a
            // later one fails.
            _sw.Flush();
        }

        public static GrandCouleeTestBus FromString( string s )
        {
            string[] bits = s.Split(Delimiter, StringSplitOptions.None);
            // Fewer than seven fields gives null; fields past the seventh are ignored.
            if (bits.Length < 7)
                return null;
            double hw, maxpf;
            // Both numbers must parse with the current culture, otherwise null is returned.
            if (double.TryParse(bits[5], out hw) && double.TryParse(bits[6], out maxpf))
                return new GrandCouleeTestBus(bits[0], bits[1], bits[2], bits[3], bits[4], hw, maxpf);
            else
                return null;
        }

        public override string ToString()
        {
            // Only constructor values are written, so an object rebuilt by FromString starts with
            // the default Tolerance, MaxIterations and WriteLogFile.
            string[] bits = { _name, _xyfile, _newxyfile, _leftPowDevsFile, _rightPowDevsFile, _hydroWeight.ToString(), _maxPowerFlow.ToString() };
            return string.Join(Delimiter[0], bits);
        }
    }
}
