/*
 * Builds and runs an environmental-versus-hydropower optimization on a Modsim network. Setup reads
 * the network from one xy file, optionally imports scenario data, writes the result to a new xy
 * file and reloads that copy. It then wires a LinearModeler, EnvVsHydroInputs and an OptiModel
 * into a ConditionalGradientSolver. Solve calls Setup, times only the solver run, and closes the
 * per-run log afterwards; each Converged event appends one CSV row to that log, which is opened on
 * the first event. ToString and FromString turn the constructor arguments into one tab-separated
 * line and back.
 */
using System;
using System.Diagnostics;
using System.IO;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using ASquared.ModelOptimization;

namespace iwpm.optimization
{
    public partial class GrandCouleeTDG : IScenarioSolvable
    {
        /// <summary>
        /// Field separator shared by ToString and FromString. A round trip only works when no
        /// field, including the Bounds text, itself contains a tab.
        /// </summary>
        public static readonly char Delim = '\t';
        public static readonly char[] Delims = { Delim };

        /// <summary>
        /// Set by OnError whenever the model reports an error and exposed through ErrorOccurred;
        /// nothing in this class sets it back to false.
        /// </summary>
        bool _error = false;
        string _name;
        string _oldxyfile;
        string _newxyfile;
        string _weightsfile;
        string _datafile;
        Model _model;
        LinearModeler _envModel;
        Bounds _thresholds;
        ConditionalGradientSolver _solver;
        OptiModel _optiModel;
        /// <summary>
        /// Log writer: null until the first Converged event opens it, and closed and nulled again
        /// in Solve's finally block.
        /// </summary>
        StreamWriter _sw = null;
        bool _writeLog = true;
        double _envWeight;
        double _hydroWeight;
        double _tolerance;
        double _scaleFactor;
        int _maxIterations;
        string _scenariosFile;

        /// <summary>
        /// Filled in by Setup from the new xy path; _basename is the prefix of every log and debug
        /// file written in _solver_Converged.
        /// </summary>
        string _dir, _basename;

        /// <summary>
        /// Reset and started only after Setup returns, so SolutionTime covers the solver run but
        /// not file reading, writing or model construction.
        /// </summary>
        Stopwatch _sWatch = new Stopwatch();
        public string Name { get { return _name; } }
        public bool ErrorOccurred { get { return _error; } }
        public bool WriteLogFile { get { return _writeLog; } set { _writeLog = value; } }
        public TimeSpan SolutionTime { get { return _sWatch.Elapsed; } }

        public GrandCouleeTDG(  string oldxyfile, 
                                string newxyfile, 
                                string weightsfile, 
                                string datafile, 
                                Bounds thresholds, 
                                double envWeight, 
                                double hydroWeight, 
                                double scaleFactor, 
                                double tolerance, 
                                int maxIterations, 
                                string scenariosFile )
        {
            _oldxyfile = oldxyfile;
            _newxyfile = newxyfile;
            // The run name is the new xy file name without folder or extension, e.g. "out\run1.xy"
            // gives "run1".
            _name = Path.GetFileNameWithoutExtension( _newxyfile );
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
            // Read the original xy file
            _model = new Model();
            // Handlers are attached before reading, so messages and errors raised while reading
            // already reach the console and can set _error.
            _model.OnMessage += new Model.OnMessageDelegate(OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(OnError);
            XYFileReader.Read( _model, _oldxyfile );

            // Read the scenario
            if( _scenariosFile != "" )
            {
                DataImporter importer = new DataImporter( _model, _scenariosFile );
                importer.Import();
            }

            // Write out a new xy file
            _dir = Path.GetDirectoryName( Path.GetFullPath( _newxyfile ) );
            // The folder is created before XYFileWriter.Write so that the write has somewhere to
            // go.
            if( !Directory.Exists( _dir ) )
                Directory.CreateDirectory( _dir );
            // Built with a literal backslash, e.g. folder "C:\runs" and "run1.xy" give
            // "C:\runs\run1".
            _basename = _dir + "\\" + Path.GetFileNameWithoutExtension( _newxyfile );
            XYFileWriter.Write( _model, _newxyfile, XYFileWriter.CompressionLevelTypes.Extreme, OutputVersionType.Latest );

            // Open the new xy file
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(OnError);
            XYFileReader.Read( _model, _newxyfile );

            // Setup the TDG model
            _envModel = new LinearModeler( _weightsfile, _datafile, new GrandCouleeTDGMapper(_model), "#");

            // Use objective combination mapper
            EnvVsHydroInputs inputs = new EnvVsHydroInputs( _envModel, _thresholds, _envWeight, _hydroWeight );
            // The model's own maxit is also set to the iteration limit, alongside the solver's
            // MaxIterations below.
            _optiModel = new OptiModel( _model, ObjectiveFormulation.EnvVsHydro, inputs ); 
            _model.maxit = _maxIterations;

            _solver = new ConditionalGradientSolver( _optiModel );
            // Logging is driven entirely by this event; each time it is raised, _solver_Converged
            // writes one row.
            _solver.Converged += new EventHandler(_solver_Converged);
            _solver.Tolerance = _tolerance;
            _solver.MaxIterations = _maxIterations;            
        }

        void _solver_Converged(object sender, EventArgs e)
        {
            // _writeLog can also be cleared by a failed open below, which stops later events from
            // trying to open the file again.
            if( !_writeLog )
                return;

            // Check to see if the file is open
            if( _sw == null )
            {
                try
                {
                    // The solver log and the OptiModel debug file take their paths from the same
                    // basename. They are set here, on the first event, together with the CSV.
                    _sw = new StreamWriter( _basename + "_log.csv" );

                    _solver.LogFile = _basename + "_log_CGM.txt";
                    _optiModel.Debug(_basename + "_debug.csv");

                    // Nine column names and a trailing comma; each data row below writes the same
                    // nine values in the same order.
                    _sw.WriteLine("Timestep,Iteration,EnvModel inputs,EnvModel output symbol,EnvModel Eval,EnvWeight,HydroWeight,Tolerance,Total Optimum,");
                }
                catch
                {
                    // Any exception from opening the CSV, setting the solver log or starting debug
                    // output turns logging off until WriteLogFile is set true again.
                    _writeLog = false;
                    _sw = null;
                    Console.WriteLine("Log file " + _basename + "_log.csv could not be opened for writing...");
                    return;
                }
            }

            // Write data for each iteration of the model
            _sw.WriteLine( _model.mInfo.CurrentModelTimeStepIndex + "," + 
                _model.mInfo.Iteration + "," + 
                _envModel.CurrSymX.ToString() + "," +
                _envModel.CurrSymY.ToString() + "," +
                _envModel.CurrEval.ToString() + "," +
                _envWeight.ToString() + "," +
                _hydroWeight.ToString() + "," +
                _solver.Tolerance.ToString() + "," +
                _solver.TotalOptimum );
            // Each row is flushed at once, so rows already written are on disk even if a later
            // iteration throws.
            _sw.Flush();
        }

        public void Solve()
        {
            try
            {
                // Setup runs inside the try, so errors while reading, writing or building the
                // model are reported in the same way as solver errors.
                Setup();

                _sWatch.Reset();
                _sWatch.Start();
                _solver.Solve();
            }
            catch( Exception e )
            {
                // The exception is not rethrown; it is passed to the model's FireOnError, so Solve
                // returns normally.
                _model.FireOnError( e.ToString() );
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
            // Field order is the index order FromString expects: 0-3 file paths, 4 thresholds, 5-9
            // numbers, 10 scenarios file (possibly empty).
            return _oldxyfile + "\t" + _newxyfile + "\t" + _weightsfile + "\t" + _datafile + "\t" + _thresholds.ToString() + "\t" + _envWeight.ToString() + "\t" + _hydroWeight.ToString() + "\t" + _scaleFactor.ToString() + "\t" + _tolerance.ToString() + "\t" + _maxIterations + "\t" + _scenariosFile;
        }

        public static GrandCouleeTDG FromString( string s )
        {
            // StringSplitOptions.None keeps empty fields, so a line ending in a tab yields an
            // eleventh field holding "".
            string[] bits = s.Split( Delims, StringSplitOptions.None );
            // Ten fields is the minimum; with exactly ten there is no scenarios file and "" is
            // used.
            if( bits.Length < 10 )
                return null;

            double envWeight, hydroWeight, scaleFactor, tolerance;
            int maxIterations;
            // All five numbers must parse or the whole line yields null. TryParse and ToString
            // both use the current culture, so a line written and read under the same culture
            // round-trips.
            if( double.TryParse( bits[5], out envWeight ) && double.TryParse( bits[6], out hydroWeight ) && double.TryParse( bits[7], out scaleFactor ) && double.TryParse( bits[8], out tolerance ) && int.TryParse( bits[9], out maxIterations ) )
            {
                return new GrandCouleeTDG( bits[0], bits[1], bits[2], bits[3], Bounds.FromString( bits[4] ), envWeight, hydroWeight, scaleFactor, tolerance, maxIterations, ( bits.Length >= 11 ? bits[10] : "" ) );                
            }
            else
            {
                return null;
            }
        }
    }
}
