/*
 * Runs one hydropower optimization scenario on a two-bus grid. Solve calls Setup, which rewrites
 * the input network to a new path and reads it back, groups hydropower targets into a left and a
 * right bus, loads and scales a power series, and wraps these in a TwoBusSystem objective driven
 * by a ConditionalGradientSolver. While solving, the solver's iteration-bottom event has the grid
 * update its multipliers, and the grid can hold off convergence. Each convergence event appends a
 * row to a CSV log that is opened on first use and closed when Solve ends. FromString and ToString
 * convert a scenario to and from one tab-separated line.
 */
using System;
using System.IO;
using System.Diagnostics;
using Melvorix.Modsim.ModsimModel;
using Melvorix.Modsim.ModsimIO;
using ASquared.ModelOptimization;
using System.Linq;

namespace iwpm.optimization
{
    public partial class GrandCouleeTestBusWind : IScenarioSolvable
    {
        Model _model;
        /// <summary>
        /// The left and right target arrays go to TwoBusSystemInputs and are written to the CSV in
        /// this same order, two columns per target.
        /// </summary>
        HydropowerTarget[] _left;
        HydropowerTarget[] _right;

        ConditionalGradientSolver _solver;
        OptiModel _optiModel;
        TwoBusSystem _grid;

        public int Tolerance
        {
            get { return _tolerance; }
            set { _tolerance = value; }
        }

        public int MaxIterations
        { 
            get { return _maxIterations; }
            set { _maxIterations = value; }
        }

        /// <summary>
        /// Created by the first writeLog call and closed and cleared in the finally block of Solve.
        /// </summary>
        StreamWriter _sw = null; // Stream for Power log file


       
        int _tolerance = 10;
        int _maxIterations = 50;

        string _name;
        public string Name
        {
            get { return _name; }
        }

        string _xyfile;
        string _newxyfile;
        string _powDevsFile;
        double _hydroWeight;
        double _maxPowerFlow;
        bool _errorOccurred = false;
        public bool ErrorOccurred { get { return _errorOccurred; } }

        Stopwatch _sWatch = new Stopwatch();
        public TimeSpan SolutionTime { get { return _sWatch.Elapsed; } } 

        double _scaleFactor;

        /// <summary>
        /// Starting at -1 means the first IterBottom event on a new instance raises it to 0 and
        /// skips the multiplier update. After that, Converged resets it to 0, so the next event
        /// raises it to 1 and does update.
        /// </summary>
        int _iter = -1;

        public bool WriteLogFile = true;


        public GrandCouleeTestBusWind(string name, string xyfile, string newxyfile, string powDevsFile,  double hydroWeight, double maxPowerFlow, double scaleFactor)
        {
            _name = name;
            _xyfile = xyfile;
            _newxyfile = newxyfile;
            _powDevsFile = powDevsFile;
            _hydroWeight = hydroWeight;
            _maxPowerFlow = maxPowerFlow;

            _scaleFactor = scaleFactor; 
            
        }

        /// <summary>
        /// Builds every object the solve needs; it runs again on each Solve call, so each run
        /// starts with a new model and solver.
        /// </summary>
        void Setup()
        {
            // Read file and then write to new location to set file path correctly
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            XYFileReader.Read(_model, _xyfile);
            // Has a trailing backslash because it is joined directly to file names, including the
            // power log path further down.
            string dir = Path.GetDirectoryName(Path.GetFullPath(_newxyfile)) + "\\";
            if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
            // The model is written to the new location and then read back from there, so
            // _model.fname names the new file. writeLog and the power log path build their output
            // names from it.
            XYFileWriter.Write(_model, _newxyfile, XYFileWriter.CompressionLevelTypes.Medium, OutputVersionType._100000);
            // Read model
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            XYFileReader.Read(_model, _newxyfile);

            _left = new HydropowerTarget[] {
                _model.hydro.GetHydroTarget("CHJ_Target")                                           
             };

            _right = new HydropowerTarget[] { 
                _model.hydro.GetHydroTarget("GCL_GenTarget"), _model.hydro.GetHydroTarget("BNK_PumpTarget"),
                _model.hydro.GetHydroTarget("BNK_GenTarget")                              
            };




            _model.hydro.IterativeTechnique = IterativeSolutionTechnique.LinearApproximation;
            _model.hydro.SetHydroLinkCosts(_hydroWeight);




            TimeSeries power = HydroTargetUpdater.ReadPowerFile(_powDevsFile, _model);

            // The power series is scaled by _scaleFactor before the grid inputs receive it.
            power.Scale(_scaleFactor);

            TwoBusSystemInputs inputs = new TwoBusSystemInputs(_model, _left, _right, power, null, 
                                                               _hydroWeight, _maxPowerFlow);

            _optiModel = new OptiModel(_model, ObjectiveFormulation.TwoBusSystem, inputs);

            // The cast relies on the TwoBusSystem formulation having been requested. If the cast
            // fails, it throws inside Solve's try block.
            _grid = (TwoBusSystem)_optiModel.objective;

            // A fixed share of the load goes to the left bus, whatever the scenario settings are.
            _grid.PortionOfLoadOnLeft = 0.31;

            _grid.PowerLogFile = dir + Path.GetFileNameWithoutExtension(_model.fname) + "_log_power.txt";
            _grid.PowerMaxIterations = _maxIterations;
            _grid.PowerTolerance = _tolerance;

            // The model's iteration limit is twice the solver's limit. For example, 50 becomes
            // 100.
            _model.maxit = _maxIterations * 2;

            _solver = new ConditionalGradientSolver(_optiModel);

            _solver.IterBottom += new EventHandler(_solver_IterBottom);
            _solver.Converged += new EventHandler(_solver_Converged);

            _solver.Tolerance = _tolerance;
            _solver.MaxIterations = _maxIterations;
        }

        public void Solve()
        {
            // The error handler sets this flag during the run, so it is cleared first. Otherwise a
            // previous run's error would carry over.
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
                // The exception text is passed to the model's error reporting instead of being
                // rethrown, so callers check ErrorOccurred.
                _model.FireOnError(e.ToString());
            }
            finally { _sWatch.Stop(); if (_sw != null) _sw.Close(); _sw = null; }
            
        }

        /// <summary>
        /// Runs at the bottom of each solver iteration. Apart from the very first event, it asks
        /// the grid whether its power deviations are resolved.
        /// </summary>
        void _solver_IterBottom(object sender, EventArgs e)
        {
            _iter = _iter + 1;
            if (_iter == 0) return;
            //So long as there are outstanding power deviations, I want to try to iterate.
            bool isConverged = _grid.UpdateMultipliers();

            // This can only clear the solver's convergence flag, never set it. When the grid is
            // satisfied, the solver's own test decides.
            if (!isConverged) _solver.IsConverged = false;
        }

        /// <summary>
        /// Each reported convergence adds one CSV row for the current time step.
        /// </summary>
        void _solver_Converged(object sender, EventArgs e)
        {
            _iter = 0;
            writeLog();
        }

        void _model_OnModsimError(string message)       
        {
            _errorOccurred = true;
            Console.WriteLine(message);
        }

        void _model_OnMessage(string message)
        {
            Console.WriteLine(message);
        }

       

        /// <summary>
        /// Opens the CSV, writes its header, and creates the debug file on the first call, then
        /// appends one row of production, targets and bus figures per call.
        /// </summary>
        void writeLog()
        {
            if (!WriteLogFile) return;
            if (this._sw == null)
            {
                try
                {
                    string dir = Path.GetDirectoryName(Path.GetFullPath(_model.fname)) + "\\";
                    string fname = dir + Path.GetFileNameWithoutExtension(_model.fname);
                    
                    _sw = new StreamWriter(fname + "_power.csv");
                    _solver.LogFile = "";
                    _optiModel.Debug(fname + "_debug.csv");
                    

                    // Each target gets a production column and a target column. The header order
                    // must match the row order built below.
                    _sw.WriteLine(
                        "TimeStep," + string.Join(",",_left.Select(targ => targ.Name + " Energy Production (MWh),"+ targ.Name + " Energy Target (MWh)"))
                        + "," + string.Join(",", _right.Select(targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)")) +
                        ",Left Bus Deviation (MWh),Right Bus Deviation (MWh),Swing Bus Power (MW),Max Power Flow (MW)," + 
                        "Calculated Power Flow (MW),Total Load(MW)"
                        );

                }
                catch (Exception ex)
                {
                    // When the file cannot be opened, logging is switched off for the rest of this
                    // instance's life, so later calls return at once.
                    WriteLogFile = false;
                    Console.WriteLine("Exception occurred when attempting to open output power file. Is it open in another application?\n" +
                                      ex.ToString());
                    return;
                }
                     
            }
            // Each row starts with the model's current time step index and then follows the
            // header's column order.
            System.Text.StringBuilder sb  = new System.Text.StringBuilder(_model.mInfo.CurrentModelTimeStepIndex.ToString() + ",");
            sb.Append(string.Join(",",_left.Select(targ => targ.Energy.ToString() + "," + targ.EnergyTarget.ToString())));
            sb.Append(",");
            sb.Append(string.Join(",",_right.Select(targ => targ.Energy.ToString() + "," + targ.EnergyTarget.ToString())));                
            sb.Append("," + _grid.LeftPowerDeviation.ToString());
            sb.Append("," + _grid.RightPowerDeviation.ToString());
            sb.Append("," + _grid.SwingBusPower.ToString());
            sb.Append("," + _grid.MaxPowerFlow.ToString());
            sb.Append("," + _grid.CalculatedPowerFlow.ToString());
            sb.Append("," + _grid.TotalLoad.ToString());

            _sw.WriteLine(
                 sb.ToString());
            // Flushing after each row keeps the written rows on disk even if the run stops before
            // Solve closes the stream.
            _sw.Flush();
            
            
           
        }

        public static string[] Delimiter = new string[] { "\t" };

        /// <summary>
        /// Expects the fields name, input file, new file, power deviations file, hydro weight, max
        /// power flow and scale factor, in that order. Extra fields are ignored. It returns null
        /// when there are fewer than seven fields or when any of the three numbers fails to parse.
        /// </summary>
        public static GrandCouleeTestBusWind FromString(string s)
        {
            string[] splits = s.Split(Delimiter, StringSplitOptions.None);
            if (splits.Length < 7) return null;
            double hw;
            double mpf;
            double sf;
            if (double.TryParse(splits[4], out hw) && double.TryParse(splits[5], out mpf)
                && double.TryParse(splits[6], out sf))
            {
                return new GrandCouleeTestBusWind(splits[0], splits[1], splits[2], splits[3], hw, mpf, sf);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// This is the inverse of FromString. The numbers are formatted with the current culture,
        /// the same culture that TryParse uses when reading them back.
        /// </summary>
        public override string ToString()
        {
            string[] splits = new string[] {_name, _xyfile, _newxyfile, _powDevsFile, _hydroWeight.ToString(),
            _maxPowerFlow.ToString(), _scaleFactor.ToString()};
            return string.Join(Delimiter[0], splits);
        }

    }
}
