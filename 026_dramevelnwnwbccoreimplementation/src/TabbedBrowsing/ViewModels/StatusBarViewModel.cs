/*
 * The view model for a status bar with ten fixed label/value slots plus the SNC, scripting,
 * Personas and expand state. The constructor creates the ten StatusBarRecord objects once and
 * keeps each in both an index dictionary and the observable collection. Later updates change those
 * same objects by index: 0–3 hold system, client, user and language; 4–8 hold program, transaction
 * and timing values; 9 holds the flavor name. The selected slot is saved in Settings separately
 * for SapGui canvases and for other canvas types, and changing CanvasAppType restores the matching
 * one. Localized labels are static and refreshed when translations reload.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Commands;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
  public class StatusBarViewModel : ViewModel
  {
    private bool _isSncEnabled;
    private SapGuiScriptingState _sapGuiScripting = SapGuiScriptingState.OFF;
    private string _screenPersonasToolTip = null;
    private bool _isPersonasActiveFontBrush;
    private SapGuiStatusBarInfo _statusBarInfo = null;
    private bool _isExpanded;
    private bool _isMinimized;
    /// <summary>
    /// Holds a SapGuiScreenPersonasStates value, not a bool; the code here handles ACTIVE,
    /// NOT_ACTIVE and NOT_AVAILABLE.
    /// </summary>
    private SapGuiScreenPersonasStates _isPersonasEnabled;
    private StartPersonasCommand _startPersonasCommand;
    /// <summary>
    /// These texts are static and public, so every instance shares them; Translation_Refilled
    /// overwrites them, and the four menu labels pass through GetAcceleratedText.
    /// </summary>
    public static string EXPAND_SYSTEMINFO = Translation.Get(NwbcTextID.SH_OPENSYSINFO);
    public static string COLLAPSE_SYSTEMINFO = Translation.Get(NwbcTextID.SH_CLOSESYSINFO);
    public static string SNC_ENABLED_INFO = Translation.Get(NwbcTextID.SH_SNCENABLED);
    public static string SNC_DISABLED_INFO = Translation.Get(NwbcTextID.SH_SNCDISABLED);
    public static string SYSTEMLABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_SYSTEM_MENU));
    public static string CLIENTLABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_CLIENT_MENU));
    public static string USERLABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_USER_MENU));
    public static string LANGUAGELABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_LANGUAGE_MENU));
    private string _showSystemInfoTooltip = Translation.Get(NwbcTextID.SH_SHOWSYSINFO);
    /// <summary>
    /// Maps slots 0–9 to the same record instances held in _statusBarrecords, so writing through
    /// the dictionary updates what the collection shows.
    /// </summary>
    private Dictionary<int, StatusBarRecord> _indexToRecord = new Dictionary<int, StatusBarRecord>();
    private StatusBarInfosCollection _statusBarrecords = new StatusBarInfosCollection();
    /// <summary>
    /// -1 means not yet loaded; the constructor replaces both with the stored values, or 0 if
    /// nothing is stored.
    /// </summary>
    private int _restoredDefaultIndex = -1;
    private int _restoredGuiIndex = -1;
    private string _scriptingToolTip;
    private CanvasAppType _canvasAppType;

    /// <summary>
    /// Replaces every '&' in the text with '_'; if the text contains
    /// neither '&' nor '_', it is prefixed with '_'
    /// </summary>
    private static string GetAcceleratedText(string text)
    {
      if (text.StartsWith("&") || text.Contains("&"))
      {
        text = text.Replace("&", "_");
        return text;
      }
      // Examples: "System" becomes "_System", which makes its first letter the access key;
      // "Sys_tem" already has a marker and is returned unchanged; "&Client" was turned into
      // "_Client" above.
      if (!text.StartsWith("_") && !text.Contains("_"))
      {
        //We are adding '_' instead of '&' as Sap GUI menus() API is not working with '&'
        return "_" + text;
      }
      return text;
    }

    /// <summary>
    /// Settings keys for the expanded flag and the two remembered selection indices, one for SapGui
    /// canvases and one for all other canvas types.
    /// </summary>
    private static String StatusBarViewIsExpanded = "StatusBarViewIsExpanded";
    private static String StatusBarSelectedRecordIndex = "StatusBarSelectedRecordIndex";
    private static String StatusBarSelectedRecordGuiIndex = "StatusBarSelectedRecordGuiIndex";

    public StatusBarViewModel()
    {
      // Created first because ScreenPersonasToolTip stores its text in this command's Description.
      _startPersonasCommand = new StartPersonasCommand(this, "");
      // If nothing is stored, the status bar starts expanded.
      _isExpanded = Settings.INSTANCE.FetchBoolean(StatusBarViewIsExpanded, true);
      Translation.Refilled += Translation_Refilled;
      if (_restoredDefaultIndex == -1)
      {
        _restoredDefaultIndex = Settings.INSTANCE.FetchInteger(StatusBarSelectedRecordIndex, 0);
      }
      if (_restoredGuiIndex == -1)
      {
        _restoredGuiIndex = Settings.INSTANCE.FetchInteger(StatusBarSelectedRecordGuiIndex, 0);
      }
      // Exactly ten slots, all hidden until a value arrives; StatusBarInfo and the named
      // properties address them by these keys.
      for (int i = 0; i < 10; i++)
      {
        var record = new StatusBarRecord(){IsVisible = false};
        _indexToRecord.Add(i, record);
        _statusBarrecords.Add(record);
      }


      // Saves the selection for the current canvas type, writing only when the index changed.
      // Example: choosing slot 5 on a SapGui canvas stores "5" under
      // StatusBarSelectedRecordGuiIndex and leaves the default index alone. If the selection was
      // cleared to null, IndexOf returns -1, and that value is compared and stored the same way.
      _statusBarrecords.SelectedRecordChanged += (a, b) =>
                                                 {
                                                   var index = _statusBarrecords.IndexOf(_statusBarrecords.SelectedRecord);
                                                   if (CanvasAppType == CanvasAppType.CANVAS_APPTYPE_SAPGUI)
                                                   {
                                                     if (index != _restoredGuiIndex)
                                                     {
                                                       _restoredGuiIndex = index;
                                                       // Invariant culture keeps the stored number free of
                                                       // locale formatting, and Persist writes it out at
                                                       // once.
                                                       Settings.INSTANCE.Store(StatusBarSelectedRecordGuiIndex, _restoredGuiIndex.ToString(System.Globalization.CultureInfo.InvariantCulture));
                                                       Settings.INSTANCE.Persist();
                                                     }
                                                   }
                                                   else
                                                   {
                                                     if (index != _restoredDefaultIndex)
                                                     {
                                                       _restoredDefaultIndex = index;
                                                       Settings.INSTANCE.Store(StatusBarSelectedRecordIndex, _restoredDefaultIndex.ToString(System.Globalization.CultureInfo.InvariantCulture));
                                                       Settings.INSTANCE.Persist();
                                                     }
                                                   }
                                                   // Raised on every selection change, whether or not
                                                   // anything was saved, so bindings to
                                                   // SelectedStatusBarRecord refresh.
                                                   SendPropertyChanged("SelectedStatusBarRecord");
                                                 };
      // Assigned after the handler is attached, so the handler runs once here. The stored index
      // must be between 0 and 9; any other value has no dictionary entry, and the lookup throws
      // KeyNotFoundException.
      _statusBarrecords.SelectedRecord = _indexToRecord[_restoredDefaultIndex];

    }

    public string ShowSystemInfoTooltip
    {
      set
      {
        if (value != _showSystemInfoTooltip)
        {
          _showSystemInfoTooltip = value;
          SendPropertyChanged("ShowSystemInfoTooltip");
        }
      }
      get { return _showSystemInfoTooltip; }
    }

    /// <summary>
    /// Write-only. Copies a SapGuiStatusBarInfo into slots 0–9. Slots 0–2 use the localized labels
    /// when the supplied label is null or whitespace. Slot 3 always uses LANGUAGELABEL.
    /// </summary>
    public SapGuiStatusBarInfo StatusBarInfo
    {
      set
      {
        _statusBarInfo = value;
        if (value != null)
        {
          
          SetRecordValues(0, Validate.IsNullOrWhiteSpace(_statusBarInfo.SystemNameLabel) ? SYSTEMLABEL : _statusBarInfo.SystemNameLabel, _statusBarInfo.SystemName);
          SetRecordValues(1, Validate.IsNullOrWhiteSpace(_statusBarInfo.ClientLabel) ? CLIENTLABEL : _statusBarInfo.ClientLabel, _statusBarInfo.Client); 
          SetRecordValues(2, Validate.IsNullOrWhiteSpace(_statusBarInfo.UserLabel) ? USERLABEL : _statusBarInfo.UserLabel, _statusBarInfo.User);
          SetRecordValues(3, LANGUAGELABEL, _statusBarInfo.Language);
          SetRecordValues(4, _statusBarInfo.ProgramLabel, _statusBarInfo.Program);
          SetRecordValues(5, _statusBarInfo.TransactionLabel, _statusBarInfo.Transaction);
          SetRecordValues(6, _statusBarInfo.ResponseTimeLabel, _statusBarInfo.ResponseTimeValue);
          SetRecordValues(7, _statusBarInfo.InterpretationTimeLabel, _statusBarInfo.InterpretationTimeValue);
          SetRecordValues(8, _statusBarInfo.RoundTripsFlushesLabel, _statusBarInfo.RoundTripsFlushesValue);
          // Slot 9 is written only when Personas is available; otherwise it keeps whatever it held
          // before.
          if (IsPersonasEnabled != SapGuiScreenPersonasStates.NOT_AVAILABLE)
          {
            SetRecordValues(9, _statusBarInfo.FlavorNameLabel, _statusBarInfo.FlavorNameValue);
          }
        }
        else
        {
          // A null info clears slots 4–9 only; system, client, user and language keep their last
          // values and visibility.
          for (int i = 4; i < 10; i++)
          {
            ResetRecord(i);
          }
        }
        // Slot visibility may have changed, so bindings re-read the computed HasVisibleInfoItems.
        SendPropertyChanged("HasVisibleInfoItems");
      }
    }

    /// <summary>
    /// Marks the slot visible even when the value is null or empty. After construction, only
    /// ResetRecord and the empty-value branches of SystemInfo, Client, User and Language hide a
    /// slot.
    /// </summary>
    private void SetRecordValues(int index, String titel, String value)
    {
      _indexToRecord[index].Title = titel;
      _indexToRecord[index].Value = value;
      _indexToRecord[index].IsVisible = true;
    }    
    private void ResetRecord(int index)
    {
      _indexToRecord[index].Title = "";
      _indexToRecord[index].Value = "";
      _indexToRecord[index].IsVisible = false;
    }
    
    /// <summary>
    /// Refreshes the shared texts after translations reload. Labels already copied into records
    /// keep the old text until the next StatusBarInfo or named-property update; only the two
    /// computed tooltips are announced again here.
    /// </summary>
    private void Translation_Refilled()
    {
      EXPAND_SYSTEMINFO = Translation.Get(NwbcTextID.SH_OPENSYSINFO);;
      COLLAPSE_SYSTEMINFO = Translation.Get(NwbcTextID.SH_CLOSESYSINFO);;
      SNC_ENABLED_INFO = Translation.Get(NwbcTextID.SH_SNCENABLED);;
      SNC_DISABLED_INFO = Translation.Get(NwbcTextID.SH_SNCDISABLED);;
      SYSTEMLABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_SYSTEM_MENU));;
      CLIENTLABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_CLIENT_MENU));;
      USERLABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_USER_MENU));;
      LANGUAGELABEL = GetAcceleratedText(Translation.Get(NwbcTextID.SH_LANGUAGE_MENU));;
      // Goes through the setter, so it notifies only if the text actually changed.
      ShowSystemInfoTooltip = Translation.Get(NwbcTextID.SH_SHOWSYSINFO);;
      SendPropertyChanged("SncToolTip");
      SendPropertyChanged("ExpandCollapseToolTip");
     
    }

    /// <summary>
    /// Shows the action the toggle would take: the collapse text while expanded, the expand text
    /// while collapsed.
    /// </summary>
    public string ExpandCollapseToolTip
    {
      get
      {
        if (_isExpanded)
        {
          return COLLAPSE_SYSTEMINFO;
        }
        return EXPAND_SYSTEMINFO;
      }
    }

    public string SncToolTip
    {
      get
      {
        if (_isSncEnabled)
        {
          return SNC_ENABLED_INFO;
        }
        return SNC_DISABLED_INFO;
      }
    }

    /// <summary>
    /// Kept as the command's Description rather than in a field, so the tooltip and the command
    /// text are always one value.
    /// </summary>
    public string ScreenPersonasToolTip
    {
      get
      {
        return _startPersonasCommand.Description;
      }
      set
      {
        if (value != _startPersonasCommand.Description)
        {
          _startPersonasCommand.Description = value;
          SendPropertyChanged("ScreenPersonasToolTip");
        }
      }
    }

    /// <summary>
    /// Also announces SncToolTip, because that text is derived from this flag.
    /// </summary>
    public bool IsSncEnabled
    {
      get { return _isSncEnabled; }
      set
      {
        if (value != _isSncEnabled)
        {
          _isSncEnabled = value;
          SendPropertyChanged("IsSncEnabled");
          SendPropertyChanged("SncToolTip");
        }
      }
    }

    /// <summary>
    /// Each change is saved to Settings and persisted at once; the constructor reads it back under
    /// the same key. The tooltip is announced too, because it depends on this flag.
    /// </summary>
    public bool IsExpanded
    {
      get { return _isExpanded; }
      set
      {
        if (value != _isExpanded)
        {
          _isExpanded = value;
          SendPropertyChanged("IsExpanded");
          Settings.INSTANCE.Store(StatusBarViewIsExpanded, _isExpanded.ToString());
          Settings.INSTANCE.Persist();
          SendPropertyChanged("ExpandCollapseToolTip");

        }
      }
    }

    public bool IsMinimized
    {
      get { return _isMinimized; }
      set
      {
        if (value != _isMinimized)
        {
          _isMinimized = value;
          SendPropertyChanged("IsMinimized");
        }
      }
    }

    public SapGuiScriptingState Scripting
    {
      get {return _sapGuiScripting; }
      set 
      {
        if (value != _sapGuiScripting)
        {
          _sapGuiScripting = value;
          SendPropertyChanged("Scripting");
        }  
      }
    }

    public SapGuiScreenPersonasStates IsPersonasEnabled
    {
      get { return _isPersonasEnabled; }
      set
      {
        if (value != _isPersonasEnabled)
        {
          _isPersonasEnabled = value;
          SendPropertyChanged("IsPersonasEnabled");
          //required to immediately reenable the personas command
          if (!_isPersonasEnabled.Equals(SapGuiScreenPersonasStates.NOT_AVAILABLE))
          {
            System.Windows.Input.CommandManager.InvalidateRequerySuggested();
          }
          // NOT_AVAILABLE, or any other state, leaves IsPersonasActiveFontBrush at its previous
          // value.
          if (_isPersonasEnabled.Equals(SapGuiScreenPersonasStates.NOT_ACTIVE))
          {
            IsPersonasActiveFontBrush = false;
          }
          else if (_isPersonasEnabled.Equals(SapGuiScreenPersonasStates.ACTIVE))
          {
            IsPersonasActiveFontBrush = true;
          }
        }
      }
    }

    /// <summary>
    /// IsPersonasEnabled sets this to true on ACTIVE and false on NOT_ACTIVE; it can also be set
    /// directly.
    /// </summary>
    public bool IsPersonasActiveFontBrush
    {
      get { return _isPersonasActiveFontBrush; }
      set
      {
        if (value != _isPersonasActiveFontBrush)
        {
          _isPersonasActiveFontBrush = value;
          SendPropertyChanged("IsPersonasActiveFontBrush");
        }
      }
    }

    public StartPersonasCommand StartPersonasCommand
    {
      get { return _startPersonasCommand; }
    }

    /// <summary>
    /// Slots 0–3 follow one pattern. A non-empty value shows the slot with the current localized
    /// label, replacing any custom label set by StatusBarInfo. A null or empty value hides the slot
    /// and stores "", so the getter then returns "" and not null. Example: setting "ABC" shows slot
    /// 0 with SYSTEMLABEL; setting null afterwards hides it and leaves Value as "".
    /// </summary>
    public string SystemInfo
    {
      get { return _indexToRecord[0].Value; }
      set
      {
        if (value != _indexToRecord[0].Value)
        {
          if (!String.IsNullOrEmpty(value))
          {
            _indexToRecord[0].Value = value;
            _indexToRecord[0].Title = SYSTEMLABEL;
            _indexToRecord[0].IsVisible = true;
          }
          else
          {
            _indexToRecord[0].Title = SYSTEMLABEL;
            _indexToRecord[0].Value = "";
            _indexToRecord[0].IsVisible = false;
          }

          SendPropertyChanged("SystemInfo");
        }
      }
    }

    /// <summary>
    /// Same pattern as SystemInfo, for slot 1 with CLIENTLABEL.
    /// </summary>
    public string Client
    {
      get { return _indexToRecord[1].Value; }
      set
      {
        if (value != _indexToRecord[1].Value)
        {
          if (!String.IsNullOrEmpty(value))
          {
            _indexToRecord[1].Value = value;
            _indexToRecord[1].Title = CLIENTLABEL;
            _indexToRecord[1].IsVisible = true;
          }
          else
          {
            _indexToRecord[1].Title = CLIENTLABEL;
            _indexToRecord[1].Value = "";
            _indexToRecord[1].IsVisible = false;
          }
          SendPropertyChanged("Client");
        }
      }
    }

    /// <summary>
    /// Same pattern as SystemInfo, for slot 2 with USERLABEL.
    /// </summary>
    public string User
    {
      get { return _indexToRecord[2].Value; }
      set
      {
        if (value != _indexToRecord[2].Value)
        {
          if (!String.IsNullOrEmpty(value))
          {
            _indexToRecord[2].Value = value;
            _indexToRecord[2].Title = USERLABEL;
            _indexToRecord[2].IsVisible = true;
          }
          else
          {
            _indexToRecord[2].Title = USERLABEL;
            _indexToRecord[2].Value = "";
            _indexToRecord[2].IsVisible = false;
          }
          SendPropertyChanged("User");
        }
      }
    }

    /// <summary>
    /// Same pattern as SystemInfo, for slot 3 with LANGUAGELABEL.
    /// </summary>
    public string Language
    {
      get { return _indexToRecord[3].Value; }
      set
      {
        if (value != _indexToRecord[3].Value)
        {
          if (!String.IsNullOrEmpty(value))
          {
            _indexToRecord[3].Value = value;
            _indexToRecord[3].Title = LANGUAGELABEL;
            _indexToRecord[3].IsVisible = true;
          }
          else
          {
            _indexToRecord[3].Title = LANGUAGELABEL;
            _indexToRecord[3].Value = "";
            _indexToRecord[3].IsVisible = false;
          }
          SendPropertyChanged("Language");
        }
      }
    }

    public string ScriptingToolTip
    {
      get { return _scriptingToolTip; }
      set
      {
        if (value != _scriptingToolTip)
        {
          _scriptingToolTip = value;
          SendPropertyChanged("ScriptingToolTip");
        }
      }
    }

    /// <summary>
    /// Guarded by IsActive, so repeated calls activate the commands only once.
    /// StartPersonasCommand.OnQueryEnabled checks its own IsActive, which ActivateCommands turns
    /// on.
    /// </summary>
    internal void Activate()
    {
      if (!IsActive)
      {
        ActivateCommands();
        IsActive = true;
      }
    }

    public bool IsActive
    {
      get;
      set;
    }

    /// <summary>
    /// Changing the type swaps in the selection remembered for that type. The SelectedRecordChanged
    /// handler then compares against the new type's index, finds it equal, and so the restore does
    /// not rewrite Settings. An index of -1 has no entry, and the lookup throws.
    /// </summary>
    public CanvasAppType CanvasAppType
    {
      get { return _canvasAppType; }
      set
      {
        if (value != _canvasAppType)
        {
          _canvasAppType = value;          
          SendPropertyChanged("CanvasAppType");
          if (CanvasAppType == CanvasAppType.CANVAS_APPTYPE_SAPGUI)
          {
            _statusBarrecords.SelectedRecord = _indexToRecord[_restoredGuiIndex];
          }
          else
          {
            _statusBarrecords.SelectedRecord = _indexToRecord[_restoredDefaultIndex];
          }
        }
      }
    }

    /// <summary>
    /// Computed on each read from the records' IsVisible flags; the StatusBarInfo setter raises the
    /// change notification for it.
    /// </summary>
    public bool HasVisibleInfoItems
    {
      get
      {
        return StatusBarrecords.Any(p => p.IsVisible);
      }
    }

    public StatusBarInfosCollection StatusBarrecords
    {
      get { return _statusBarrecords; }
      set { _statusBarrecords = value; }
    }
    
    /// <summary>
    /// Both overrides pass straight to the one command this view model owns.
    /// </summary>
    override internal void DeactivateCommands()
    {
      _startPersonasCommand.Deactivate();     
    }

    override internal void ActivateCommands()
    {
      _startPersonasCommand.Activate();      
    }

    /// <summary>
    /// A null value is ignored, so the view cannot clear the selection through this property. The
    /// change notification comes from the SelectedRecordChanged handler set up in the constructor.
    /// </summary>
    public StatusBarRecord SelectedStatusBarRecord
    {
      get { return _statusBarrecords.SelectedRecord; }
      set 
      {
        if (_statusBarrecords.SelectedRecord != value)
        {
            if(value != null)
            _statusBarrecords.SelectedRecord = value;
        }
      }
    }
  }
}
