/*
 * Runs one two-bus hydropower scenario. Solve rebuilds a model from an input XY file, writes a
 * compressed copy and reloads it, then attaches the scaled power-deviation series to a
 * TwoBusSystem objective and drives a ConditionalGradientSolver over it. Solver events tie the
 * parts together: after each iteration the grid's multipliers are updated and can block
 * convergence, and each convergence appends one row of energy and power-flow figures to a CSV next
 * to the model file. The first row opens that file's writer, and the end of Solve closes it.
 * Scenarios round-trip through a tab-separated string via ToString and FromString.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Diagnostics;
using Melvorix.Modsim.ModsimIO;
using Melvorix.Modsim.ModsimModel;
using ASquared.ModelOptimization;


namespace Melvorix.Modsim.ModsimOptimization
{
    public class GrandCouleeTestBusWind : IScenarioSolvable
    {
        /// <summary>
        /// Shared by every instance. ToString joins with its first entry and FromString splits on
        /// all its entries, so changing it changes both formats.
        /// </summary>
        public static string[] Delimiter = new String[] { "\t" };

        /// <summary>
        /// Only stores settings; no file is read or written until Solve calls Setup.
        /// </summary>
        public GrandCouleeTestBusWind(string name, string xyfile, string newxyfile, string powDevsFile,
            double hydroWeight, double maxPowerFlow, double scaleFactor
            ) {
                _name = name;
                _xyfile = xyfile;
                _newxyfile = newxyfile;
                _powDevsFile = powDevsFile;
                _hydroWeight = hydroWeight;
                _maxPowerFlow = maxPowerFlow;
                _scaleFactor = scaleFactor;
            }

        #region Fields
        StreamWriter _sw = null;
        Model _model;
        HydropowerTarget[] _left;
        HydropowerTarget[] _right;
        TwoBusSystem _grid;
        OptiModel _optiModel;
        ConditionalGradientSolver _solver;
        string _name;
        string _xyfile;
        string _newxyfile;
        string _powDevsFile;        
        /// <summary>
        /// Used both as the grid's power tolerance and as the solver tolerance in Setup.
        /// </summary>
        int _tolerance = 10;
        /// <summary>
        /// Also sets the grid's power iteration cap and, doubled, the model's maxit; with the
        /// default 50 that is 100.
        /// </summary>
        int _maxIterations = 50;
        double _hydroWeight;
        double _maxPowerFlow;        
        double _scaleFactor;
        bool _errorOccurred = false;
        #endregion

        #region Properties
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

        public string Name
        {
            get { return _name; }
        }

        public bool ErrorOccurred
        {
            get { return _errorOccurred; }
        }

        public TimeSpan SolutionTime
        {            
            // Covers only the solver run, because Solve resets the watch after Setup, so reading
            // and writing the XY files is excluded.
            get { return _sWatch.Elapsed; }
        }
        #endregion

        Stopwatch _sWatch = new Stopwatch();

        private void Setup() {
            _model = new Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);

            // reduce file size as much as possible
            XYFileReader.Read(_model, _xyfile);
            // Directory of the compressed copy, with a trailing backslash so file names can be
            // appended; the grid's power log is written here too.
            string fullPath = System.IO.Path.GetDirectoryName(Path.GetFullPath(_newxyfile)) + @"\";
            if (!System.IO.Directory.Exists(fullPath))
                System.IO.Directory.CreateDirectory(fullPath);
            XYFileWriter.Write(_model, _newxyfile, XYFileWriter.CompressionLevelTypes.Type3, OutputVersionType.B17_4);
            // A fresh model is loaded from the compressed copy, so the scenario runs on what was
            // written, and its handlers must be attached again.
            _model = new Melvorix.Modsim.ModsimModel.Model();
            _model.OnMessage += new Model.OnMessageDelegate(_model_OnMessage);
            _model.OnModsimError += new Model.OnModsimErrorDelegate(_model_OnModsimError);
            XYFileReader.Read(_model, _newxyfile);
            _left = new HydropowerTarget[] {
                    _model.hydro.GetHydroTarget("CHJ_Target") };
            _right = new HydropowerTarget[] {
                _model.hydro.GetHydroTarget("GCL_GenTarget"),
                _model.hydro.GetHydroTarget("BNK_PumpTarget"),
                _model.hydro.GetHydroTarget("BNK_GenTarget") };
        
            _model.hydro.IterativeTechnique = IterativeSolutionTechnique.Relaxation;
            _model.hydro.SetHydroLinkCosts(_hydroWeight);

            var timeSerPow = HydroTargetUpdater.ReadPowerFile(_powDevsFile, _model);
            // Scaled before it is handed to the grid inputs, so every deviation the objective sees
            // is already multiplied; a factor of 2 doubles each value.
            timeSerPow.Scale(_scaleFactor);
            TwoBusSystemInputs inputs = new TwoBusSystemInputs(
                _model, _left, _right, timeSerPow, null, _hydroWeight,
                _maxPowerFlow);

            _optiModel = new OptiModel(_model, ObjectiveFormulation.TwoBusSystem, inputs);
            // The cast holds because the objective was built with the TwoBusSystem formulation on
            // the line above.
            _grid = (TwoBusSystem)_optiModel.objective;            
            // A fixed value, not one of the constructor settings.
            _grid.PortionOfLoadOnLeft = 0.31;
            _grid.PowerLogFile = fullPath + Path.GetFileNameWithoutExtension(_model.fname) + "_log_power.txt";
            _grid.PowerMaxIterations = _maxIterations;
            _grid.PowerTolerance = _tolerance;
            _model.maxit = _maxIterations * 2;
            // instantiate the optimizer                        
            _solver = new ConditionalGradientSolver(_optiModel);            
            _solver.IterBottom += new EventHandler(_solver_IterBottom);
            _solver.Converged += new EventHandler(_solver_Converged);
            _solver.Tolerance = _tolerance;
            _solver.MaxIterations = _maxIterations;                
        }

        public void Solve()
        {
            _errorOccurred = false;
            try {
                Setup();                
                _sWatch.Reset();
                _sWatch.Start();
                _solver.Solve();
            }
            catch (Exception e) {
                // Failures from Setup or the solver are reported through the model rather than
                // thrown to the caller.
                _model.FireOnError(e.ToString());
            }
            finally {
                // Closed on failure too. Clearing the writer makes the next Solve open the power
                // file again, overwriting it.
                _sWatch.Stop();
                if (_sw != null) _sw.Close();
                _sw = null;
            }        
        }

        public bool WriteLogFile = true;
        /// <summary>
        /// Starting at -1 makes the first iteration after construction skip the multiplier update.
        /// Converged resets it to 0, so later steps update from their first iteration on.
        /// </summary>
        int _iter = -1;
        private void _solver_IterBottom(object sender, EventArgs e) {
            _iter++;
            if (_iter == 0) return;
            bool isConverged = _grid.UpdateMultipliers();
            // Multipliers can only withdraw convergence, never grant it, so the solver's own test
            // must also pass.
            if (!isConverged) _solver.IsConverged = false;
        }  

        private void _solver_Converged(object sender, EventArgs e) {
            _iter = 0;
            writeLog();
        }

        private void _model_OnMessage(string message) {
            Console.WriteLine(message);
        }

        private void _model_OnModsimError(string message) {
            _errorOccurred = true;
            Console.WriteLine(message);
        }              

        private void writeLog() {            
            if (!WriteLogFile) return;
            // The writer opens on the first converged step and stays open across steps until Solve
            // closes it.
            if (_sw == null) {
                try {
                    // setup the power file
                    string modelDir = Path.GetDirectoryName(Path.GetFullPath(_model.fname)) + @"\";
                    string file = modelDir + Path.GetFileNameWithoutExtension(_model.fname);                    
                    _sw = new StreamWriter(file + "_power.csv");
                    _solver.LogFile = "";                    
                    _optiModel.Debug(file + "_debug.csv"); 
                    // write excel header
                    _sw.WriteLine("TimeStep," +
                        string.Join(",", Array.ConvertAll(_left, targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)")) +
                    "," + string.Join(",", Array.ConvertAll(_right, targ => targ.Name + " Energy Production (MWh)," + targ.Name + " Energy Target (MWh)")) +
                        ",Left Bus Deviation (MWh),Right Bus Deviation (MWh),Swing Bus Power (MW),Max Power Flow (MW),Calculated Power Flow (MW),Total Load(MW)");                            
                }
                catch (Exception e) {
                    // Turns logging off for the rest of this instance's life, so a locked file is
                    // reported once rather than at each step.
                    WriteLogFile = false;
                    Console.WriteLine("Exception occurred when attempting to open output power file. Is it open in another application?\n" + e.ToString());
                    return;
                }
            }
            // write data
            var sb = new StringBuilder(_model.mInfo.CurrentModelTimeStepIndex.ToString() + ",");
            // Column order here must match the header. With one left and three right targets, a
            // row has 1 + 8 + 6 = 15 fields.
            sb.Append(string.Join(",", Array.ConvertAll(_left, targ => (targ.Energy).ToString() + "," + (targ.EnergyTarget).ToString())));
            sb.Append(",");
            sb.Append(string.Join(",", Array.ConvertAll(_right, targ => (targ.Energy).ToString() + "," + (targ.EnergyTarget).ToString())));
            sb.Append(",");
            sb.Append(_grid.LeftPowerDeviation.ToString());
            sb.Append(",");
            sb.Append(_grid.RightPowerDeviation.ToString());
            sb.Append(",");
            sb.Append(_grid.SwingBusPower.ToString());
            sb.Append(",");
            sb.Append(_grid.MaxPowerFlow.ToString());
            sb.Append(",");
            sb.Append(_grid.CalculatedPowerFlow.ToString());
            sb.Append(",");
            sb.Append(_grid.TotalLoad.ToString());
            _sw.WriteLine(sb.ToString());
          
            // Flushing each row keeps the file readable while the run is still going.
            _sw.Flush();            
        }

        /// <summary>
        /// Create a new Bus System configuration from String s, see ToString();
        /// </summary>
        public static GrandCouleeTestBusWind FromString(string s) {
            // Expects at least seven tab-separated fields. Extra fields are ignored, and a failed
            // parse of any of the three numbers gives null. For example, a, b.xy, c.xy, d.txt,
            // 1.5, 500 and 2 separated by tabs give weight 1.5, max flow 500 and scale 2.
            string[] splt = s.Split(Delimiter, StringSplitOptions.None);
            if (splt.Length < 7) return null;
            double hweight, maxPowFlow, scaleFactor;
            if (double.TryParse(splt[4], out hweight)
                && double.TryParse(splt[5], out maxPowFlow)
                && double.TryParse(splt[6], out scaleFactor)) {
                return new GrandCouleeTestBusWind(
                    splt[0], splt[1], splt[2], splt[3], hweight, maxPowFlow, scaleFactor);    
            }
            else {
                return null;
            }      
        }

        public override string ToString() {
            var s = new String[] { _name, _xyfile, _newxyfile, _powDevsFile, 
                _hydroWeight.ToString(), _maxPowerFlow.ToString(), _scaleFactor.ToString() };     
            // Numbers use the current culture both here and in FromString's TryParse, so the round
            // trip holds within one culture.
            return string.Join(Delimiter[0], s);
        }        
    }
}
