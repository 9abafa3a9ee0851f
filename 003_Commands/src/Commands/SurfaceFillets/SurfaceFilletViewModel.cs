using System;
using Rhino.UI;

namespace Commands.Commands.SurfaceFillets
{
  /// <summary>
  /// Holds the settings for the surface fillet dialog.
  /// </summary>
  public class SurfaceFilletViewModel : ViewModel
  {
    double _tanSlider;
    double _innerSlider;
    int _nBlendType;
    int _nBlendDegree;
    int _nRailDegree;
    bool _bTrim;
    bool _bExtend;
    bool _bJoin;
    bool _bContinueAcrossFaces;
    bool _bZebra;

    /// <summary>
    /// One slot per blend degree 3, 4 and 5, indexed by degree minus 3; slots start at zero until a
    /// degree is first left.
    /// </summary>
    private double[] _savedTanSlider = new double[3];
    private double[] _savedInnerSlider = new double[3];
    /// <summary>
    /// Degree whose slider values are currently live; it picks the slot to save into when the
    /// degree changes.
    /// </summary>
    private int _lastDegree = 3;

    public SurfaceFilletViewModel(double innerSlider, double tanSlider, int nBlendType, int nDegree, int nRailDegree, bool bTrim, bool bJoin, bool bExtend, bool bContinueAcrossFaces, bool bZebra)
    {
      _tanSlider = tanSlider;
      _innerSlider = innerSlider;
      _nBlendType = nBlendType;
      _nBlendDegree = nDegree;
      _nRailDegree = nRailDegree;
      _bTrim = bTrim;
      _bJoin = bJoin;
      _bExtend = bExtend;
      _bContinueAcrossFaces = bContinueAcrossFaces;
      // Only blend type 1 seeds the saved slots, and only for a degree in 3..5; any other degree
      // would index outside the arrays.
      if (nBlendType == 1)
      {
        if (nDegree >= 3 && nDegree <= 5)
        {
          _lastDegree = nDegree;
          _savedTanSlider[nDegree - 3] = tanSlider;
          _savedInnerSlider[nDegree - 3] = innerSlider;
        }
      }

      _bZebra = bZebra;
    }

    /// <summary>
    /// Raised when the dialog needs to be recalculated to show updated preview curves.
    /// </summary>
    public event EventHandler<EventArgs> OnRecalcNeeded;

    /// <summary>
    /// Raised when the command needs to be recycled.
    /// </summary>
    public event EventHandler<EventArgs> OnRecycleCommandLine;

    /// <summary>
    /// Raises the recycle command line event.
    /// </summary>
    public void RaiseRecycleCommandLine()
    {
      OnRecycleCommandLine?.Invoke(this, new EventArgs());
    }

    /// <summary>
    /// Raises the recalc event.
    /// </summary>
    public void RaiseUpdateNeeded()
    {
      OnRecalcNeeded?.Invoke(this, new EventArgs());
    }

    public double TanSlider
    {
      get => _tanSlider;
      set
      {
        // SetProperty returns false when the value is unchanged, so the preview is recalculated
        // only on a real change.
        if (SetProperty(value, ref _tanSlider))
        {
          RaiseUpdateNeeded();
        }
      }
    }

    public double InnerSlider
    {
      get => _innerSlider;
      set
      {
        if (SetProperty(value, ref _innerSlider))
        {
          RaiseUpdateNeeded();
        }
      }
    }

    public int BlendType
    {
      get => _nBlendType;
      set
      {
        if (!SetProperty(value, ref _nBlendType))
        {
          return;
        }
        RaiseUpdateNeeded();
      }
    }

    /// <summary>
    /// Zero based index used to bind to combobox 
    /// </summary>
    public int BlendDegreeIndex
    {
      // Maps degree 3..5 to combobox index 0..2; a degree outside that range gives an index
      // outside the list.
      get => BlendDegree-3; //  Degree - should return corresponding index, 3->0,4->1,5->2
      set => BlendDegree = value + 3; // Index - return degree
    }

    public int BlendDegree
    {
      get => _nBlendDegree;
      set
      {
        if (!SetProperty(value, ref _nBlendDegree))
        {
          return;// No Change
        }

        // Remember master degree
        if (_lastDegree<3 || _lastDegree>5) 
        {
          _lastDegree = 3;
        }
        // Save the outgoing degree's sliders before loading the new degree's, or switching back
        // would lose them.
        _savedTanSlider[_lastDegree-3] = _tanSlider;
        _savedInnerSlider[_lastDegree-3] = _innerSlider;

        // The new degree must be 3..5 or this index throws; a degree never visited loads 0 for
        // both sliders.
        TanSlider = _savedTanSlider[_nBlendDegree-3];
        InnerSlider = _savedInnerSlider[_nBlendDegree-3];

        // Remember master degree
        _lastDegree = _nBlendDegree;

        RaiseUpdateNeeded();
      }
    }

    /// <summary>
    /// Rail degree value.
    /// </summary>
    public int RailDegree
    {
      get => _nRailDegree;
      set
      {
        // Only 3 and 5 are taken; other values are ignored outright, as is an unchanged value, so
        // no recalc is raised for them.
        if (value == _nRailDegree || (value != 3 && value != 5))
        {
          return;
        }

        if (!SetProperty(value, ref _nRailDegree))
        {
          return;// No Change
        }
        RaiseUpdateNeeded();
      }
    }

    public bool Trim
    {
      get => _bTrim;
      set
      {
        if (!SetProperty(value, ref _bTrim))
        {
          return;
        }

        RaiseUpdateNeeded();
      }
    }

    public bool Join
    {
      get => _bJoin;
      set
      {
        if (!SetProperty(value, ref _bJoin))
        {
          return;
        }
        RaiseUpdateNeeded();
      }
    }

    public bool Extend
    {
      get => _bExtend;
      set
      {
        if (!SetProperty(value, ref _bExtend))
        {
          return;
        }
        RaiseUpdateNeeded();
      }
    }

    public bool ContinueAcrossFaces
    {
      get => _bContinueAcrossFaces;
      set
      {
        if (!SetProperty(value, ref _bContinueAcrossFaces))
        {
          return;
        }
        RaiseUpdateNeeded();
      }
    }

    /// <summary>
    /// Gets or sets whether to show zebra stripes.
    /// </summary>
    public bool ZebraMode
    {
      get => _bZebra;
      // No recalc is raised here, so toggling zebra does not rebuild the preview curves.
      set => SetProperty(value, ref _bZebra);
    }
  }
}
