/*
 * Sets up and runs one hydropower optimization. It reads a source xy model, optionally imports
 * scenario data into it, and writes the result to a new xy file. It then reloads that file as an
 * OptiModel with a hydro-target objective and solves it with a conditional gradient solver. Setup
 * must run before any property that reaches the solver or OptiModel, and both constructors call
 * it. Setting LogFilePath opens a CSV log. Each solver Converged event appends a row to it, and
 * Solve times the run and closes the log. FromString and ToString convert one tab-separated line
 * whose columns follow Headers.
 */
using System;
using System.Linq;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using ASquared.ModelOptimization;

namespace iwpm.optimization
{
    public class HydroScenario : IScenarioSolvable
    {
        public static readonly char Delim = '\t';
        public static readonly char[] Delims = new char[] { Delim };
        /// <summary>
        /// The seven columns here set the field order for both FromString and ToString; the last
        /// column, the imports file, may be left off.
        /// </summary>
        public static readonly string Headers = "Scenario_Name" + Delim + "Hydropower_Weight" + Delim + "Tolerance" + Delim + "Max_Iterations" + Delim + "Input XY File" + Delim + "Output Directory" + Delim + "Scenarios_Import_File";

        #region Fields
            private string _name = null;
            private string _newxyfile = null;
            private string _oldxyfile = null;
            private string _scenfile = null;

            private HydroTargetSeeker _objective = null;

            /// <summary>
            /// Holds the model read from the source file only until Setup swaps in the OptiModel's
            /// own MODSIM model.
            /// </summary>
            private Model _model = null;

            private string _debugFile = "";

            private System.Diagnostics.Stopwatch _sWatch = new System.Diagnostics.Stopwatch();
            
            private OptiModel _optModel = null;
            private ConditionalGradientSolver _solver = null;

            /// <summary>
            /// CSV log writer; it stays null when no log path was given or opening failed, and then
            /// _writeLog writes nothing.
            /// </summary>
            System.IO.StreamWriter _sw = null;
            private bool _error = false;

        #endregion

        #region IScenarioSolvable properties
            /// <summary>
            /// Get or set the scenario's name
            /// </summary>
            public string Name { get { return _name; } set { _name = value; } }

            /// <summary>
            /// Get the scenario imports file that was provided on construction. May be an empty string
            /// </summary>
            public string ScenarioImportsFile { get { return _scenfile; } }

            /// <summary>
            /// Returns the path of the optimized copy written by Setup, not the source file.
            /// </summary>
            public string ModelFilePath
            {
                get { return _newxyfile; }
            }
            /// <summary>
            /// Write-only. With targets A and B the header is
            /// "Date,Optimum,TotalOptimum,Time_Sec,A_Simulated,B_Simulated,A_Target,B_Target",
            /// which matches the row order built in _writeLog.
            /// </summary>
            public string LogFilePath
            {
                set
                {
                    try
                    {
                        _sw = new System.IO.StreamWriter(value);
                        string[] targets = Array.ConvertAll<HydropowerTarget, string>(
                            _objective.Targets, delegate(HydropowerTarget target) { return target.Name; }
                        );
                        string line = string.Join("_Simulated," , targets) + "_Simulated,";
                        line += string.Join("_Target," , targets) + "_Target";
                        _sw.WriteLine("Date,Optimum,TotalOptimum,Time_Sec," + line);
                    }
                    catch
                    {
                        // Any failure to open or write leaves logging off rather than throwing.
                        _sw = null;
                    }
                }
            }
            public string DebugFilePath
            {
                get { return _debugFile; }
                set
                {
                    if (value != null && value != "")
                    {
                        // For "C:\runs\dbg.txt" this gives "C:\runs\dbg", so the solver log below
                        // becomes "C:\runs\dbglog_CGM.txt".
                        string debugDir = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(value)) + '\\' + System.IO.Path.GetFileNameWithoutExtension(value);
                        // Stores the path and passes it to the OptiModel's Debug in one
                        // expression; a null or empty value only clears the solver log and keeps
                        // the old _debugFile.
                        _optModel.Debug(_debugFile = value);
                        _solver.LogFile = debugDir + "log_CGM.txt";
                    }
                    else
                        _solver.LogFile = "";
                }
            }
            public ConditionalGradientSolver Solver
            {
                get { return _solver; }
            }
            public OptiModel Model
            {
                get { return _optModel; }
            }
            public double Tolerance
            {
                get { return _solver.Tolerance; }
                set { _solver.Tolerance = value; }
            }
            public int MaxIterations
            {
                get { return _solver.MaxIterations; }
                set 
                { 
                    // Keeps the solver and MODSIM iteration limits equal, as Setup does.
                    _solver.MaxIterations = value;
                    _optModel.MODSIMModel.maxit = value;
                }
            }
            public double HydropowerWeight
            {
                // Parameters is converted on read; Setup and the setter store the weight as a
                // double.
                get { return Convert.ToDouble(_optModel.Parameters); }
                set { _optModel.Parameters = value; }
            }
            public TimeSpan SolutionTime
            {
                get { return _sWatch.Elapsed; }
            }
            public bool ErrorOccurred
            {
                get { return _error; }
            }
        #endregion

        #region Constructors & setup
            /// <summary>
            /// An empty imports file means Setup skips the data import.
            /// </summary>
            public HydroScenario(string name, string oldxyfile, string newxyfile, double hydropowerWeight, double tolerance, int maxIterations)
                :this(name, oldxyfile, newxyfile, hydropowerWeight, tolerance, maxIterations, "") { }

            /// <summary>
            /// Required constructor; provides the parameters used to initialize the instance.
            /// </summary>
            public HydroScenario(string name, string oldxyfile, string newxyfile, double hydropowerWeight, double tolerance, int maxIterations, string scenarioImportsFile)
            {
                Setup(name, oldxyfile, newxyfile, hydropowerWeight, tolerance, maxIterations, scenarioImportsFile);
            }

            public void Setup(string name, string oldxyfile, string newxyfile, double hydropowerWeight, double tolerance, int maxIterations, string scenarioImportsFile)
            {
                // Record arguments
                _name = name;
                _newxyfile = newxyfile;
                _oldxyfile = oldxyfile;
                _scenfile = scenarioImportsFile;
                _model = new Model();
                XYFileReader.Read(_model, oldxyfile);
                // Only a non-empty imports path triggers the import.
                if (scenarioImportsFile != "")
                {
                    DataImporter di = new DataImporter(_model, scenarioImportsFile);
                    di.Import();
                }

                // Save optimized xy file
                string newDir = System.IO.Path.GetDirectoryName(newxyfile);
                // GetDirectoryName gives "" for a bare file name; the file then goes to the
                // current directory and no directory is created.
                if (newDir != "" && !System.IO.Directory.Exists(newDir))
                    System.IO.Directory.CreateDirectory(newDir);
                // The imported data reaches the optimization only because the model is written to
                // newxyfile here and OptiModel then loads from that file.
                XYFileWriter.Write(_model, newxyfile, XYFileWriter.CompressionLevelTypes.ShortList, OutputVersionType.OPTIMIZED);

                _optModel = new OptiModel(newxyfile, ObjectiveFormulation.HydroTargets, 1d);
                // From here on _model is the OptiModel's instance, so the handlers below are
                // attached to the model that is actually solved.
                _model = _optModel.MODSIMModel;
                _model.OnMessage += new Model.OnMessageDelegate(MODSIMModel_OnMessage);
                _model.OnModsimError += new Model.OnModsimErrorDelegate(MODSIMModel_OnModsimError);
                _model.maxit = maxIterations;
                _optModel.Parameters = hydropowerWeight;

                // The cast throws InvalidCastException if this formulation yields any other
                // objective type.
                _objective = (HydroTargetSeeker)_optModel.objective;

                // Set up optimizer
                _solver = new ConditionalGradientSolver(_optModel);
                // Each Converged event adds one log row through _writeLog.
                _solver.Converged += new EventHandler(_solver_Converged);
                _solver.Tolerance = tolerance;
                _solver.MaxIterations = maxIterations;
            }
            /// <summary>
            /// Listens for MODSIMModel OnModsimError events.
            /// </summary>
            /// <param name="message">The message passed by the OnModsimError event.</param>
            private void MODSIMModel_OnModsimError(string message)
            {
                _error = true;
                System.Console.WriteLine(message);
            }
            /// <summary>
            /// Listens for MODSIMModel OnMessage events.
            /// </summary>
            /// <param name="message">The message passed by the OnMessage event.</param>
            private void MODSIMModel_OnMessage(string message)
            {
                System.Console.WriteLine(message);
            }
        #endregion

        #region Event listeners
        /// <summary>
        /// Runs once per Converged event and appends the current simulated and target energies.
        /// </summary>
        private void _solver_Converged(object sender, EventArgs e)
        {
            _writeLog();
        }
        #endregion

        #region Actions
            /// <summary>
            /// Invokes the scenario solver.
            /// </summary>
            public void Solve()
            {
                try
                {
                    // Begin timing method
                    _sWatch.Reset();
                    // Resetting first makes SolutionTime cover only this call; rows logged during
                    // the run show the time elapsed so far.
                    _sWatch.Start();

                    _solver.Solve();

                    // Stop timing
                    _sWatch.Stop();
                }
                catch (Exception e)
                {
                    // The exception is reported through the MODSIM model, and the stopwatch is
                    // cleared so SolutionTime reads zero after a failure.
                    _optModel.MODSIMModel.FireOnError(e.ToString());
                    _sWatch.Reset();
                }
                finally
                {
                    // The log is closed after every Solve, whether it succeeded or failed, so a
                    // later Solve logs nothing unless LogFilePath is set again; the empty catch
                    // also covers a null writer.
                    try { _sw.Close(); }
                    catch { }
                    finally { _sw = null; }
                }
            }
            #endregion

        #region Helper methods
            void _writeLog()
            {
                if (_sw == null)
                    return;

                string line;
                HydropowerTarget[] ht = _objective.Targets;
                // Simulated energies come first and targets second, each in the order of the
                // targets array, matching the header.
                string cols = string.Join(",", Array.ConvertAll<HydropowerTarget, string>(ht, delegate(HydropowerTarget hydroTarget) { return hydroTarget.Energy.ToString(); })) + ",";
                cols += string.Join(",", Array.ConvertAll<HydropowerTarget, string>(ht, delegate(HydropowerTarget hydroTarget) { return hydroTarget.EnergyTarget.ToString(); }));
                // Time_Sec comes from the still-running stopwatch, so it is the elapsed time at
                // this convergence.
                line = _optModel.MODSIMModel.mInfo.CurrentBegOfPeriodDate + "," + _solver.Optimum + "," +
                    _solver.TotalOptimum + "," + SolutionTime.TotalSeconds + "," + cols;

                _sw.WriteLine(line);
            }
        #endregion

        #region Static methods
            public static HydroScenario FromString(string s)
            {
                try
                {
                    string[] headers = Headers.Split(Delims);
                    string[] parts = s.Split(Delims);
                    // Accepts six or seven fields; any other count returns null.
                    if (parts.Length < headers.Length - 1 || headers.Length < parts.Length)
                        return null;

                    string infile = parts[4];
                    string outdir = parts[5];
                    // No separator is inserted, so outdir must end with one: "out\", "basin.xy"
                    // and scenario "S1" give "out\basin_S1.xy".
                    string outfile = outdir + System.IO.Path.GetFileNameWithoutExtension(infile) + "_" + parts[0] + ".xy";
                    // With only six fields no data is imported.
                    string scenfile = parts.Length == headers.Length ? parts[6] : "";
                    return new HydroScenario(
                        parts[0],
                        infile,
                        outfile,
                        Convert.ToDouble(parts[1]),
                        Convert.ToDouble(parts[2]),
                        Convert.ToInt32(parts[3]),
                        scenfile);
                }
                catch (Exception e)
                {
                    // A conversion, file or setup failure is printed and turned into null, so
                    // callers must check the result.
                    Console.WriteLine("\n\nError reading HydroScenario:\n" + e.ToString());
                    return null;
                }
            }
        #endregion

        public override string ToString()
        {
            // Writes the fields in Headers order, with the output directory as a full path ending
            // in a backslash so FromString can append the file name directly.
            return _name + Delims[0] + HydropowerWeight.ToString() + Delims[0] + Tolerance.ToString() + Delims[0] + MaxIterations +
                Delims[0] + _oldxyfile + Delims[0] + System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(_newxyfile)) + '\\' + Delims[0] + ScenarioImportsFile;
        }
    }
}
