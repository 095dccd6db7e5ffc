/*
 * Runs a two-bus grid test on a hydropower model. Setup reads the source XY file, saves it to the
 * new path and reloads that copy. It then picks one hydropower target for the left bus and three
 * for the right by fixed names, and builds an OptiModel with the TwoBusSystem formulation and a
 * ConditionalGradientSolver. Solve clears the error flag, runs Setup, times the solver and reports
 * exceptions through the model's error event. On each Converged event, writeLog adds a CSV row of
 * per-target energy and grid values to a power log opened on first use beside the model file.
 * ToString and FromString map the seven constructor arguments to and from a tab-separated line.
 */
using System.IO;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using ASquared.ModelOptimization;
using System.Diagnostics;

namespace Melvorix.Modsim.ModsimOptimization
{
    public class GrandCouleeTestBus : IScenarioSolvable
    {
        private bool _errorOccurred = false;
        private Model _model;
        private StreamWriter _sw = null;
        public bool WriteLogFile = true;
        /// <summary>
        /// The tolerance is an integer, so only whole-number tolerances can be set. Setup copies
        /// the default of 1, and the MaxIterations default of 100, into the solver.
        /// </summary>
        public int Tolerance { get { return _tolerance; } set { _tolerance = value; } }
        private int _tolerance = 1;
        public int MaxIterations { get { return _maxIterations; } set { _maxIterations = value; } }
        private int _maxIterations = 100;
        /// <summary>
        /// These arrays also fix the column order of the power log: _left holds one target and
        /// _right holds three, and each target gets two columns.
        /// </summary>
        private HydropowerTarget[] _left;
        private HydropowerTarget[] _right;
        private TwoBusSystem _grid;
        private OptiModel _optiModel;
        private ConditionalGradientSolver _solver;
        /// <summary>
        /// One tab string serves as the separator for Split in FromString and, as Delimiter[0], for
        /// Join in ToString. Because it is a public static field, changing it affects every
        /// instance.
        /// </summary>
        public static string[] Delimiter = {"\t"};
        private string _name;
        public string Name { get { return _name; } }
        public bool ErrorOccurred { get { return _errorOccurred; } }
        private string _xyfile;
        private string _newxyfile;
        private string _leftPowDevsFile;
        private string _rightPowDevsFile;
        private double _hydroWeight;
        private double _maxPowerFlow;
        public System.TimeSpan SolutionTime { get { return _sWatch.Elapsed; } }
        private Stopwatch _sWatch = new Stopwatch();

        public GrandCouleeTestBus(string name, string xyfile, string newxyfile, string leftPowDevsFile,
            string rightPowDevsFile, double hydroWeight, double maxPowerFlow)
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
            // open the new model and save it so that it is new
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            XYFileReader.Read(_model, _xyfile);
            // The path is made absolute before its directory is taken, so a bare file name still
            // yields a directory to check or create.
            string sDir = Path.GetDirectoryName(Path.GetFullPath(_newxyfile));
            if (!Directory.Exists(sDir)) Directory.CreateDirectory(sDir);
            XYFileWriter.Write(_model, _newxyfile, XYFileWriter.CompressionLevelTypes.Save_Everything,
                OutputVersionType.Version_100000_TimeStepRev_Compressed);


            // reload the saved model
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            // writeLog later builds its file paths from the fname of this reloaded model.
            XYFileReader.Read(_model, _newxyfile);

            // perform the test
            _left = new[] { _model.hydro.GetHydroTarget("CHJ_Target") };
            _right = new[] { _model.hydro.GetHydroTarget("GCL_GenTarget"), _model.hydro.GetHydroTarget("BNK_PumpTarget"), _model.hydro.GetHydroTarget("BNK_GenTarget") };
            // The solution technique and the link costs weighted by _hydroWeight are set on the
            // model before the inputs and the OptiModel are created from it.
            _model.hydro.IterativeTechnique = IterativeSolutionTechnique.LinearizationPlusLP;
            _model.hydro.SetHydroLinkCosts(_hydroWeight);
            var inputs = new TwoBusSystemInputs(_model, _left, _right, _leftPowDevsFile, _rightPowDevsFile, _hydroWeight, _maxPowerFlow);
            _optiModel = new OptiModel(_model, ObjectiveFormulation.TwoBusSystem, inputs);
            // This cast relies on the TwoBusSystem formulation producing a TwoBusSystem. Any other
            // type throws, and Solve catches it.
            _grid = (TwoBusSystem)_optiModel.objective;
            // The model's maxit and the solver's MaxIterations both take _maxIterations.
            _model.maxit = _maxIterations;
            // now the solver

            _solver = new ConditionalGradientSolver(_optiModel);
            _solver.Converged += new System.EventHandler(_solver_Converged);
            _solver.Tolerance = _tolerance;
            _solver.MaxIterations = _maxIterations;
        }

        public void Solve()
        {
            // Clearing the flag here means ErrorOccurred reflects only the latest Solve call.
            _errorOccurred = false;
            try
            {
                // Setup is inside the try, so load and cast failures are reported. The watch
                // starts only afterwards, so SolutionTime times just the solver.
                Setup();
                _sWatch.Reset();
                _sWatch.Start();
                _solver.Solve();
            }
            catch (System.Exception ex)
            {
                _model.FireOnError(ex.ToString());
            }
            finally
            {
                // On failure too the watch stops and the log closes, so the next Solve opens it again.
                _sWatch.Stop();
                if (_sw != null) _sw.Close();
                _sw = null;
            }
        }

        private void _solver_Converged(object sender, System.EventArgs e)
        {
            // All the row logic lives in writeLog; this handler only forwards the event.
            writeLog();
        }

        private void _model_OnMessage(string message)
        {
            System.Console.WriteLine(message);
        }

        private void _model_OnModsimError(string message)
        {
            _errorOccurred = true;
            System.Console.WriteLine(message);
        }

        private void writeLog()
        {
            if (!WriteLogFile) return;
            if (_sw == null)
            {
                try
                {
                    // open the file for writing
                    string logDir = Path.GetDirectoryName(Path.GetFullPath(_model.fname)) + "\\";
                    string sBase = logDir + Path.GetFileNameWithoutExtension(_model.fname);
                    _sw = new StreamWriter(sBase + "_power.csv");

                    _solver.LogFile = sBase + "_CGM.txt";
                    // The header written next has two columns per target, _left first and then
                    // _right, followed by five grid columns. The rows built below must follow the
                    // same order.
                    _optiModel.Debug(sBase + "_debug.csv");

                    //write header
                    _sw.WriteLine("TimeStep," +
                                 string.Join(",", System.Array.ConvertAll(_left, targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)")) + "," +
                                 string.Join(",", System.Array.ConvertAll(_right, targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)")) +
                                 ",Left Bus Deviation (MWh),Right Bus Deviation (MWh),Swing Pus Power (MW),Max Power Flow (MW),Calculated Power Flow (MW)"
                    );
                }
                catch (System.Exception ex)
                {
                    // Turning off the public flag stops every later event from retrying the open,
                    // unless a caller sets it back to true.
                    this.WriteLogFile = false;
                    System.Console.WriteLine("Exception occurred when attempting to open output power file. Is it open in another application?\n" + ex.ToString());
                    return;
                }
            }
            // A row is the time step index, then energy and target for each target in header
            // order, then five values read from _grid at this event. With one left and three right
            // targets, that is 1 + 2 + 6 + 5 = 14 columns.
            var sb = new System.Text.StringBuilder(_model.mInfo.CurrentModelTimeStepIndex + ",");
            sb.Append(string.Join(",",System.Array.ConvertAll(_left, targ =>targ.Energy+","+targ.EnergyTarget)));
            sb.Append(",");
            sb.Append(string.Join(",", System.Array.ConvertAll(_right, targ => targ.Energy + "," + targ.EnergyTarget)));
            sb.Append("," + _grid.LeftPowerDeviation);
            sb.Append("," + _grid.RightPowerDeviation);
            sb.Append("," + _grid.SwingBusPower);
            sb.Append("," + _grid.MaxPowerFlow);
            sb.Append("," + _grid.CalculatedPowerFlow);
            _sw.WriteLine(sb.ToString());
            // Each row is flushed to keep the file complete if the run stops early.
            _sw.Flush();
        }

        public static GrandCouleeTestBus FromString(string s)
        {
            string[] split = s.Split(Delimiter, System.StringSplitOptions.None);
            if (split.Length < 7) return null;

            double hydroWeight, maxPowerFlow;

            // Fields 0 to 4 are taken as plain strings, while fields 5 and 6 must parse as doubles
            // or null is returned. Any fields past the seventh are ignored.
            if (double.TryParse(split[5], out hydroWeight) &&
                double.TryParse(split[6], out maxPowerFlow))
                return new GrandCouleeTestBus(split[0], split[1], split[2], split[3], split[4], hydroWeight, maxPowerFlow);
            else return null;
        }

        public override string ToString()
        {
            // The order matches the indices in FromString. Both doubles use the current culture's
            // ToString, which double.TryParse reads back under the same culture.
            var s = new string[] { _name,_xyfile ,_newxyfile,_leftPowDevsFile,
            _rightPowDevsFile,_hydroWeight.ToString(),_maxPowerFlow.ToString()
            };
            return string.Join(Delimiter[0], s);
        }
    }
}
