/*
 * Builds and runs an environmental-versus-hydropower optimization for one scenario. Setup reads
 * the source XY model and optionally imports scenario data into it. It then saves the model to the
 * new XY path, reads that copy back, and builds a LinearModeler, an OptiModel and a
 * ConditionalGradientSolver around it. Solve calls Setup, times only the solver run, and passes
 * any exception to the model's error event. Each Converged event appends a row to a CSV log that
 * is opened on first use and closed when Solve ends. ToString and FromString turn the constructor
 * arguments into one tab-separated line and back.
 */
using System;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using ASquared.ModelOptimization;
using System.IO;
using System.Diagnostics;

namespace Melvorix.Modsim.ModsimOptimization
{
    public class GrandCouleeTDG:IScenarioSolvable
    {
        /// <summary>
        /// The tab separates fields in both ToString and FromString, so a field holding a tab would
        /// be split apart when the line is parsed.
        /// </summary>
        public static readonly char Delim = '\t';
        public static readonly char[] Delims = { Delim };
        private string _name;
        public string Name { get { return _name; } }

        private string _oldxyfile;
        private string _newxyfile;
        private string _weightsfile;
        private string _datafile;
        private string _scenariosFile;
        private Model _model;
        /// <summary>
        /// Set by OnError when the model raises its error event; nothing in this class sets it back
        /// to false.
        /// </summary>
        private bool _error = false;
        public bool ErrorOccurred { get { return _error; } }
        private StreamWriter _sw = null;
        private double _envWeight;
        private double _hydroWeight;
        private double _tolerance;
        private double _scaleFactor;
        private int _maxIterations;
        private LinearModeler _envModel;
        private Bounds _thresholds;
        private string _dir;
        private string _basename;
        private OptiModel _optiModel;
        private ConditionalGradientSolver _solver;
        private bool _writeLog = true;
        public bool WriteLogFile { get { return _writeLog; } set { _writeLog = value; } }

        public TimeSpan SolutionTime { get { return _sWatch.Elapsed; } }
        private Stopwatch _sWatch = new Stopwatch();

        public GrandCouleeTDG(string oldxyfile, string newxyfile, string weightsfile, string datafile,
            Bounds thresholds, double envWeight, double hydroWeight, double scaleFactor, double tolerance, int maxIterations, string scenariosFile)
        {
            _oldxyfile = oldxyfile;
            _newxyfile = newxyfile;
            // The name is the new XY file name with no directory or extension, so "out\run1.xy"
            // gives "run1".
            _name = Path.GetFileNameWithoutExtension(_newxyfile);
            _weightsfile = weightsfile;
            _datafile = datafile;
            _thresholds = thresholds;
            _envWeight = envWeight;
            _hydroWeight = hydroWeight;
            _tolerance = tolerance;
            _maxIterations = maxIterations;
            _scenariosFile = scenariosFile;
            _scaleFactor = scaleFactor;
        }

        private void OnMessage(string message)
        {
            Console.WriteLine(message);
        }
        private void OnError(string message)
        {
            _error = true;
            Console.WriteLine(message);
        }

        public void Setup()
        {
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(OnError);
            XYFileReader.Read(_model, _oldxyfile);

            // An empty path skips the import; FromString passes "" when the line has no eleventh
            // field.
            if (_scenariosFile != "")
            {
                var di = new DataImporter(_model, _scenariosFile);
                di.Import();
            }

            // save the model
            _dir = Path.GetDirectoryName(Path.GetFullPath(_newxyfile));
            if (!Directory.Exists(_dir)) Directory.CreateDirectory(_dir);
            // This prefix names every log file, so "C:\runs\a.xy" gives "C:\runs\a" and a log at
            // "C:\runs\a_log.csv".
            _basename = _dir + "\\" + Path.GetFileNameWithoutExtension(_newxyfile);
            XYFileWriter.Write(_model, _newxyfile, XYFileWriter.CompressionLevelTypes.Save_Everything, OutputVersionType.Version_100000_TimeStepRev_Compressed);

            // load it back in
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(OnError);
            // From here on, every step uses the copy read back from the new path rather than the
            // first model built from the source file.
            XYFileReader.Read(_model, _newxyfile);

            // The mapper gets _model after the reload, so the environmental model is tied to the
            // same model instance that the OptiModel and solver use.
            _envModel = new LinearModeler(
                _weightsfile,
                _datafile,
                new GrandCouleeTDGMapper(_model),
                "#");

            var inputs = new EnvVsHydroInputs(_envModel, _thresholds, _envWeight, _hydroWeight);
            _optiModel = new OptiModel(_model, ObjectiveFormulation.EnvVsHydro, inputs);

            // now the solver
            _model.maxit = _maxIterations;
            _solver = new ConditionalGradientSolver(_optiModel);
            // The handler is attached before Solve runs, so each convergence event the solver
            // raises can produce one log row.
            _solver.Converged += new System.EventHandler(_solver_Converged);
            _solver.Tolerance = _tolerance;
            _solver.MaxIterations = _maxIterations;
        }

        private void _solver_Converged(object sender, System.EventArgs e)
        {
            if (!_writeLog) return;
            // The first event opens the CSV, points the solver's own log at "_log_CGM.txt" and
            // writes the debug file. Later events reuse _sw until Solve closes it.
            if (_sw == null)
            {
                try
                {
                    // open the file for writing
                    _sw = new StreamWriter(_basename + "_log.csv");
                    _solver.LogFile = _basename + "_log_CGM.txt";
                    _optiModel.Debug(_basename + "_debug.csv");
                    _sw.WriteLine("Timestep,Iteration,EnvModel inputs,EnvModel output symbol,EnvModel Eval,EnvWeight,HydroWeight,Tolerance,Total Optimum,");
                }
                catch
                {
                    // After a failed open, logging stays off for this object, so later events and
                    // later Solve calls write no log.
                    this._writeLog = false;
                    _sw = null;
                    System.Console.WriteLine("Log file " + _basename + "_log.csv could not be opened for writing...");
                    return;
                }
            }
            // Each row holds the time step index, the iteration, the environmental model's current
            // symbols and evaluation, both weights, the tolerance and the solver's total optimum,
            // in header order.
            _sw.WriteLine(_model.mInfo.CurrentModelTimeStepIndex + "," +
                _model.mInfo.Iteration + "," +
                _envModel.CurrSymX + "," +
                _envModel.CurrSymY + "," +
                _envModel.CurrEval + "," +
                _envWeight + "," +
                _hydroWeight + "," +
                _solver.Tolerance + "," +
                _solver.TotalOptimum);
            _sw.Flush();
        }

        public void Solve()
        {
            try
            {
                // Setup runs inside the try, so file and model errors are reported too. The watch
                // starts after Setup, so SolutionTime covers only the solver.
                Setup();
                _sWatch.Reset();
                _sWatch.Start();
                _solver.Solve();
            }
            catch (Exception ex)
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

        public override string ToString()
        {
            // The field order must match FromString's indices 0 to 10. _thresholds is written
            // through its own string form and read back with Bounds.FromString.
            return _oldxyfile + Delim +
                _newxyfile + Delim +
                _weightsfile + Delim +
                _datafile + Delim +
                _thresholds + Delim +
                _envWeight + Delim +
                _hydroWeight + Delim +
                _scaleFactor + Delim +
                _tolerance + Delim +
                _maxIterations + Delim +
                _scenariosFile;
        }

        public static GrandCouleeTDG FromString(string s)
        {
            string[] split = s.Split(Delims, StringSplitOptions.None);
            // At least ten fields are needed, and field 10, the scenarios file, is optional. For
            // example, "a\tb\tc\td\tB\t1\t2\t1\t0.01\t50" parses with the scenarios file set to
            // "".
            if (split.Length < 10) return null;

            double envWeight, hydroWeight, scaleFactor, tolerance;
            int maxIterations;

            // If any of the four doubles or the integer fails to parse, null is returned instead
            // of an exception.
            if (double.TryParse(split[5], out envWeight) &&
                double.TryParse(split[6], out hydroWeight) &&
                double.TryParse(split[7], out scaleFactor) &&
                double.TryParse(split[8], out tolerance) &&
                Int32.TryParse(split[9], out maxIterations))
            {
                return new GrandCouleeTDG(split[0], split[1], split[2], split[3],
                    Bounds.FromString(split[4]), envWeight, hydroWeight, scaleFactor, tolerance, maxIterations, (split.Length >= 11 ? split[10] : ""));
            }
            else
            {
                return null;
            }
        }
    }
}
