/*
 * Couples hydropower target seeking with a two-bus power system: the targets are split into a left
 * and a right group and joined into one array, and a power function limits the net flow between
 * the buses to a maximum. Initialize must run first; it builds the joined target list, clones the
 * original targets, and creates the power function and its solver, whose Initialized event adds
 * the power-flow constraints. On each MODSIM iteration, ObjectiveFunction detects a new timestep,
 * recomputes the total load and solves the power problem, then returns a Lagrangian or augmented
 * Lagrangian objective built from the power function's multipliers Mu. UpdateMultipliers waits for
 * any parallel power solve before updating those multipliers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melvorix.Modsim.ModsimModel;
using ASquared.SymbolicMath;
using System.Threading;
using ASquared.ModelOptimization;
using System.IO;
using Microsoft.SolverFoundation.Services;
using Model = Melvorix.Modsim.ModsimModel.Model;

namespace iwpm.optimization
{
  public class TwoBusSystem : HydroTargetSeeker
  {
    private Model _model;
    private HydropowerTarget[] _left;
    private HydropowerTarget[] _right;
    private HydropowerTarget[] _all;

    private TimeSeries _leftPowerDevs;
    private TimeSeries _rightPowerDevs;

    private double _maxPowerFlow;
    private double _calcPowerFlow;

    private double _hydroWeight;


    /// <summary>
    /// Fraction of the total load assigned to the left bus; with the default 0.5 and a total load
    /// of 100, LeftLoad and RightLoad are both 50.
    /// </summary>
    private double _loadSplit = 0.5;
    private double _totalLoad;


    private PowerSystemBase _powerFxn;
    private ConditionalGradientSolver _solver;
    private double[][,] _origTargets;


    /// <summary>
    /// Starts at int.MaxValue so that the first ObjectiveFunction call sees a larger previous
    /// iteration and treats it as the start of a timestep.
    /// </summary>
    private int _prevModelIter = int.MaxValue;

    private int _pfIndexRight;
    private int _pfIndexLeft;

    private double _powerTolerance = .0001;
    private int _powerMaxIters = 500;

    private int _iter = 0;

    private string _logFile;

    private double _alpha = -1;
    private bool _useAugmented = true;

    private bool _powerUseCGM = false;

    /// <summary>
    /// When true, runs the power equations 
    /// in a separate thread from modsim
    /// </summary>
    private bool _powerInParallel = false;

    private int[] _leftindices;
    private int[] _allI;
    private double[] _weights;

    /// <summary>
    /// When true, the power problem is solved once per timestep, on its first iteration; when
    /// false, on every ObjectiveFunction call.
    /// </summary>
    private bool _powerJustAtFirst = true;
    private Thread _powerThread;

    #region Properties
    public double[][,] OriginalTargets
    {
      get { return _origTargets; }
      set { _origTargets = value; }
    }

    /// <summary>
    /// Between 0 and 1
    /// </summary>
    public double PortionOfLoadOnLeft
    {
      get { return _loadSplit; }
      set { _loadSplit = value; }
    }
    public int NumOfTargets
    {
      get { return _left.Length + _right.Length; }
    }
    public HydropowerTarget[] LeftTargets
    {
      get { return _left; }
      set { _left = value; }
    }
    public HydropowerTarget[] RightTargets
    {
      get { return _right; }
      set { _right = value; }
    }
    public double CalculatedPowerFlow
    {
      get { return _calcPowerFlow; }
    }
    public double MaxPowerFlow
    {
      get { return _maxPowerFlow; }
      set { _maxPowerFlow = value; }
    }
    public double TotalLoad { get { return _totalLoad; } }
    public double LeftLoad { get { return _loadSplit * TotalLoad; } }
    public double RightLoad { get { return (1 - _loadSplit) * TotalLoad; } }

    /// <summary>
    /// Positive when the swing bus imports more than it exports; the decisions are only assigned in
    /// the Initialized handler.
    /// </summary>
    public double SwingBusPower { get { return _swingImport.ToDouble() - _swingExport.ToDouble(); } }

    private Decision _swingImport;
    private Decision _swingExport;

    public double TimestepHours
    {
      get
      {
        // Assumes the model's timestep is a ModsimUserDefinedTimeStep; its length in hours can
        // vary with the current period's start date.
        return (_model.timeStep as ModsimUserDefinedTimeStep).ToTimeSpan(_model.mInfo.CurrentBegOfPeriodDate).TotalHours;
      }
    }

    public string PowerLogFile
    {
      get { return _logFile; }
      set { _logFile = value; }
    }

    public double PowerTolerance
    {
      get { return _powerTolerance; }
      set { _powerTolerance = value; }
    }

    public int PowerMaxIterations
    {
      get { return _powerMaxIters; }
      set { _powerMaxIters = value; }
    }
    public PowerSystemBase PowerFunction { get { return _powerFxn; } set { _powerFxn = value; } }
    public ConditionalGradientSolver PowerSolver { get { return _solver; } set { _solver = value; } }

    public LagrangeMultiplierMatrix Mu { get { return _powerFxn.Mu; } }
    public double Alpha { get { return _alpha; } set { _alpha = value; } }

    public bool UseConditionalGradientMethod { get { return _powerUseCGM; } set { _powerUseCGM = value; } }

    public bool UseAugmentedLagrangian { get { return _useAugmented; } set { _useAugmented = value; } }


    #endregion

    public double LeftPowerDeviation
    {
      get
      {
        if (_leftPowerDevs == null)
          return 0;

        // Reads column 1 of the row for the current timestep; when no deviation series was loaded,
        // the deviation is 0.
        return (double)_leftPowerDevs.dataTable.Rows[_model.mInfo.CurrentModelTimeStepIndex][1];
      }
    }

    public double RightPowerDeviation
    {
      get
      {
        if (_rightPowerDevs == null)
          return 0;

        return (double)_rightPowerDevs.dataTable.Rows[_model.mInfo.CurrentModelTimeStepIndex][1];
      }
    }



    public TwoBusSystem(Model model, HydropowerTarget[] left, HydropowerTarget[] right, string leftPowerDevsFile, string rightPowerDevsFile, double hydroWeight, double maxPowerFlow) : base(model, hydroWeight)
    {
      _model = model;
      _left = left;
      _right = right;

      // A missing file leaves the series null, so the matching deviation property returns 0.
      if (File.Exists(leftPowerDevsFile))
        _leftPowerDevs = HydroTargetUpdater.ReadPowerFile(leftPowerDevsFile, model);
      else
        _leftPowerDevs = null;

      if (File.Exists(rightPowerDevsFile))
        _rightPowerDevs = HydroTargetUpdater.ReadPowerFile(rightPowerDevsFile, model);
      else 
        _rightPowerDevs = null;


      _maxPowerFlow = maxPowerFlow;
      _hydroWeight = hydroWeight;
    }


    public TwoBusSystem(Model model, TwoBusSystemInputs inputs) : base(model, inputs.HydroObjectiveWeight)
    {
      _model = model;
      _left = inputs.LeftTargets;
      _right = inputs.RightTargets;
      _leftPowerDevs = inputs.LeftPowerDeviations;
      _rightPowerDevs = inputs.RightPowerDeviations;
      _maxPowerFlow = inputs.MaximumPowerFlow;
      _hydroWeight = inputs.HydroObjectiveWeight;
    }

    /// <summary>
    /// Left targets fill indices 0 to left count minus 1 of the joined array and right targets
    /// follow, so _leftindices also selects the left decisions in the power function's linear
    /// model.
    /// </summary>
    public override void Initialize()
    {
      base.Initialize();

      _all = new HydropowerTarget[NumOfTargets];
      _leftindices = new int[_left.Length];
      _weights = new double[_left.Length];
      _allI = new int[NumOfTargets];

      int i;
      for (i = 0; i < _left.Length; i++)
      {
        _all[i] = _left[i];
        _leftindices[i] = i;
        // Dividing energy by timestep hours gives average power; for a 24-hour step each weight is
        // 1/24.
        _weights[i] =  1.0 / TimestepHours;
        _allI[i] = i;
      }

      for (; i < NumOfTargets; i++)
      {
        _all[i] = _right[i - _left.Length];
        _allI[i] = i;
      }

      TargetCalculator = new HydroTargetCalculator(_model, _all);
      TargetCalculator.Initialize();


      _origTargets = new double[_all.Length][,];
      for (i = 0; i < _all.Length; i++) 
      {
        // Cloned so that later changes to a target's EnergyTargets do not alter the saved
        // originals.
        _origTargets[i] = (double[,])_all[i].EnergyTargets.Clone();
        
        foreach (Melvorix.Modsim.ModsimModel.Link l in _all[i].FlowLinks)
          variableMask[l.number - 1] = 1;
      }

      _powerFxn = new PowerSystemBase(_model, _all);
      _powerFxn.Initialized += new EventHandler(_powerFxn_Initialized);
      _powerFxn.Weight = _hydroWeight;
      // The linear solve is used unless the conditional gradient method is selected.
      _powerFxn.RunAsLinearProblem = !_powerUseCGM;
      SpillWeight = _hydroWeight;


      _solver = new ConditionalGradientSolver(_powerFxn);
      _solver.MaxIterations = _powerMaxIters;
      _solver.Tolerance = _powerTolerance;
      _solver.LineSearchTolerance = .1;
    }

    /// <summary>
    /// Runs when the power function raises Initialized. It builds the left bus's net power (left
    /// generation minus swing import plus swing export, divided by the hours) and bounds it by plus
    /// or minus the maximum flow, shifted by the left deviation minus the left load.
    /// </summary>
    void _powerFxn_Initialized(object sender, EventArgs e)
    {
      _powerFxn.Mu.UseAugmented = _useAugmented;
      _powerFxn.Mu.Alpha = _hydroWeight * 100;


      Term left = 0;
      List<Decision> list = new List<Decision>(_powerFxn.LinearModel.Decisions);
      for (int i = 0; i < _leftindices.Length; i++)
        left += list[_leftindices[i]] / TimestepHours;

      _swingImport = list.Find(dec => dec.Name.Equals("swingImport"));
      left -= _swingImport / TimestepHours;
      _swingExport = list.Find(dec => dec.Name.Equals("swingExport"));
      left += _swingExport / TimestepHours;

      // Example: with max flow 10, zero deviation, left load 240 and 24 hours, this is -10, so the
      // bounds become left <= 20 and left >= 0.
      _calcPowerFlow = (LeftPowerDeviation - LeftLoad) / TimestepHours;

      _powerFxn.LinearModel.AddConstraints("Powerflow",
      left <= _maxPowerFlow - _calcPowerFlow, left >= -_maxPowerFlow - _calcPowerFlow);


      // Recomputed with the left side's current energy, so the multiplier constraints below use
      // the present state and not only the load.
      _calcPowerFlow =  (sumEnergy(true, false, false) + LeftPowerDeviation - LeftLoad) / TimestepHours;

      if (_useAugmented)
        _powerFxn.ObjType = PowerSystemBase.ObjectiveType.AugmentedLagrangian;
      else
        _powerFxn.ObjType = PowerSystemBase.ObjectiveType.Lagrangian;


      _pfIndexRight = _powerFxn.AddConstraint(_leftindices, _weights, _maxPowerFlow, ConstraintType.lessOrEqual);
      _pfIndexLeft = _powerFxn.AddConstraint(_leftindices, _weights, -_maxPowerFlow, ConstraintType.greaterOrEqual);
      _powerFxn.ConstraintRhs[_pfIndexRight] = _maxPowerFlow - _calcPowerFlow;
      _powerFxn.ConstraintRhs[_pfIndexLeft] = -_maxPowerFlow - _calcPowerFlow;
    }
    
    private double sumEnergy(bool left, bool target, bool takeAbsolute)
    {
      return HydroTargetUpdater.SumEnergy(left ? _left : _right, target, takeAbsolute);
    }

    private double sumEnergyDiff(bool left, bool takeAbsolute)
    {
      return HydroTargetUpdater.SumEnergyDiff(left ? _left : _right, takeAbsolute);
    }

    #region power routines
    /// <summary>
    /// Takes column 0 of each cloned target at the current timestep index.
    /// </summary>
    private double[] getOrigTargets()
    {
      double[] d = new double[_origTargets.Length];

      for (int i = 0; i < _origTargets.Length;i++)
        d[i] = _origTargets[i][_model.mInfo.CurrentModelTimeStepIndex,0];

      return d;
    }

    public void SolvePower()
    {
      try
      {
        // The load must be set before either solve path starts.
        _powerFxn.Load = _totalLoad;

        if (_powerUseCGM)
        {
          if (_powerInParallel)
            _solver.SolveOnNewThread();
          else
            _solver.Solve();
        }
        else
        {
          // The linear path re-initializes the power function before every solve.
          _powerFxn.Initialize();
          if (_powerInParallel)
          {
            _powerThread = new Thread(_powerFxn.SolveLinear);
            _powerThread.Start();
          }
          else
            _powerFxn.SolveLinear();
        }
      }
      catch (Exception ex)
      {
        // Exceptions are written to the console and not rethrown, so the caller continues with
        // whatever state the power function holds.
        System.Console.WriteLine("Error in power solver: " + ex.ToString());
      }
    }

    public void WaitOnPower()
    {
      // If no linear thread was started, neither branch blocks and the call returns at once.
      if (_powerUseCGM)
        _solver.WaitUntilSolved();
      else if (_powerThread != null)
        _powerThread.Join();
    }
    #endregion

    public override Symbol ObjectiveFunction
    {
      get
      {
        // must do every iteration, so the data gets exchanged between modsim and the system
        double leftDeviation = LeftPowerDeviation;
        double rightDeviation = RightPowerDeviation;

        // A drop in the model's iteration counter signals a new timestep; the total load is the
        // two deviations plus the left and right target energies.
        if (_prevModelIter > _model.mInfo.Iteration)
        {
          //calculate total load and targets
          _totalLoad = leftDeviation + rightDeviation + sumEnergy(true, true, false) + sumEnergy(false, true, false);
          _iter = 0;
          if (_powerJustAtFirst)
            SolvePower();
        }

        if (!_powerJustAtFirst)
          SolvePower();

        _prevModelIter = _model.mInfo.Iteration;
        _iter++;

        // The flow is updated on every call so CalculatedPowerFlow reflects the current left
        // energy.
        _calcPowerFlow = (sumEnergy(true, false, false) + LeftPowerDeviation - LeftLoad) / TimestepHours;

        // Only the Weighted and Penalty techniques use the power-coupled objective; any other
        // technique falls back to the base objective.
        if (_model.hydro.IterativeTechnique != IterativeSolutionTechnique.Weighted &&
          _model.hydro.IterativeTechnique != IterativeSolutionTechnique.Penalty)
          return base.ObjectiveFunction;

        // min( 1/2 * (x - a)^2 + (lambda * x))
        // min( 1/2 * (x - a)^2 + (lambda * x) + (P/2 * x^2))
        // mu is 2P = dualImpact
        // just need to supply a=0
        Symbol ret = TargetCalculator.TotalSqrEnergyDiff(_powerFxn.CurrentOriginalTargets);
        ret += RoutingCompatibility;

        if (_useAugmented)
        {
          for (int i = 0; i < _all.Length; i++)
          {
            // Each target adds mu times its energy difference plus alpha/2 times its square.
            // Example: Alpha is hydroWeight * 100, so a weight of 0.01 gives alpha 1; with mu 2
            // and a difference of 3 the term is 2*3 + 0.5*9 = 10.5.
            ret += _powerFxn.Mu[i] * TargetCalculator.EnergyDiff(i);
            ret += (_powerFxn.Mu.Alpha / 2) * (TargetCalculator.EnergyDiff(i) ^ 2);
          }
        }
        else
        {
          for (int i = 0; i < _all.Length; i++)
            ret += _powerFxn.Mu[i] * TargetCalculator.Energy(i);
        }

        return ret;
      }
    }






    public bool UpdateMultipliers()
    {
      // Waiting first ensures a solve running on another thread has finished before the
      // multipliers are updated from it.
      WaitOnPower();

      return _powerFxn.UpdateMultipliers();
    }

    public ASquared.Matrix ConstraintValue()
    {
      // Delegates to the power function, so it reflects that function's most recent solve.
      return _powerFxn.ConstraintValue();
    }
  }
}
