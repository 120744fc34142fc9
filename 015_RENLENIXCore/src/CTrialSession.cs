/*
 * Runs trial-session timing on top of the delegate timer, starting with a 600000 ms interval, and
 * shows localized license messages through the runtime context. Texts come from the main
 * translation server of the data model. SetLanguageIntern caches four of them in public fields, so
 * Initialize or SetLanguage must run before the key-based DisplayMessage, otherwise those parts of
 * its text are empty. The step-based DisplayMessage uses the base class's elapse count as the step
 * and formats the current Interval into the text.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.Model;
using MIDETRA.DTM.Model.DataServer;
using LANTAVIA.Libraries.ProcessModel;
using System.Timers;
namespace RENLENIX.Core
{
  /// <summary>
  /// This class manages counting of trail session time: DTM, Communication
  /// This class is derivated from CDelegateTimer.
  /// </summary>  
  public class CTrialSession: CDelegateTimer
  {
    #region Constants
    /// <summary>
    /// Constant trial session intervall step 0
    /// </summary>
    public const long cTrialSessionStep0_msec= 600000;
    /// <summary>
    /// Constant trial session intervall step 1
    /// </summary>
    public const long cTrialSessionStep1_msec= 120000;
    public const string cLicenseTrialSessionIsExpired= "LicenseTrialSessionIsExpired";
    public const string cLicenseTrialSessionNoMoreDTM= "LicenseTrialSessionNoMoreDTM";
    public const string cLicenseTrialSessionNoMoreCom= "LicenseTrialSessionNoMoreCommunication";
    public const string cLicenseTrialSessionStep2= "LicenseTrialSessionStep2";
    public const string cLicenseTrialSessionContinue= "LicenseTrialSessionContinue";
    #endregion

    #region Fields 
    /// <summary>
    /// Current locale parameter
    /// </summary>
    public string m_LicenseTrialSessionIsExpired= string.Empty;
    public string m_LicenseTrialSessionNoMoreDTM= string.Empty;
    public string m_LicenseTrialSessionNoMoreCom= string.Empty;
    public string m_LicenseTrialSessionStep2= string.Empty;

    /// <summary>
    /// Records which step numbers already had their message shown, so each step is shown at most
    /// once. It becomes null after Dispose.
    /// </summary>
    private ArrayList m_MessageDisplayed = null;
    #endregion
    
    private bool m_disposed= false;

    #region Constructor and Destructor
    
    /// <summary>
    /// Constructor 
    /// </summary>
    public CTrialSession()
      : base(cTrialSessionStep0_msec)
    {
      m_MessageDisplayed = new ArrayList();
    }
    #endregion Constructor and Destructor

    
    #region Private Methods

    /// <summary>
    /// Looks up a text for any key on each call; the key-based message texts are cached in the
    /// fields instead.
    /// </summary>
    private string GetLanguageText(CRTContext RTContext, string key)
    {
      CDtmDataModel dataModel = (CDtmDataModel)RTContext.DataModel;
      CTransServer transServer;
      transServer = (CTransServer)dataModel.GetDataServer(CProcessTransServer.MainServerId);
      return transServer.GetAllDictonaryText(key);
    }

    
    /// <summary>
    /// Set current locale
    /// 
    ///Summary of this function:
    ///This function gets the translation server of the data model and reads the localized
    ///trial session texts from it.
    /// </summary>
    /// <param name="RTContext">Context information for runtime instance</param>
    private void SetLanguageIntern(CRTContext RTContext)
    {
      CDtmDataModel dataModel = (CDtmDataModel)RTContext.DataModel;
      CTransServer transServer= (CTransServer) dataModel.GetDataServer(CProcessTransServer.MainServerId);
      m_LicenseTrialSessionIsExpired= transServer.GetAllDictonaryText(cLicenseTrialSessionIsExpired);
      m_LicenseTrialSessionStep2= transServer.GetAllDictonaryText(cLicenseTrialSessionStep2);
      m_LicenseTrialSessionNoMoreDTM= transServer.GetAllDictonaryText(cLicenseTrialSessionNoMoreDTM);
      m_LicenseTrialSessionNoMoreCom= transServer.GetAllDictonaryText(cLicenseTrialSessionNoMoreCom);
    }

    /// <summary>
    /// Converts milliseconds to DateTime ticks (×10000) and builds a format from the non-zero hour,
    /// minute and second parts. For 600000 ms that is 6,000,000,000 ticks, which is 10 minutes, so
    /// the format " m \min " gives " 10 min ".
    /// </summary>
    private string GetFormattedInterval(double interval)
    {
      DateTime dt = new DateTime((long)(interval * 10000));
      string format = " ";
      
      if(dt.Hour > 0)
      {
        format += "h \\h ";
      }
      if(dt.Minute > 0)
      {
        format += "m \\min ";
      }
      if(dt.Second > 0)
      {
        format += "s \\s ";
      }
      
      return dt.ToString(format);
    }

    #endregion Private Methods
    #region Protected Methods

    /// <summary>
    /// Returns DialogResult.None without showing anything if this step was shown before.
    /// </summary>
    protected virtual DialogResult DisplayMessage(CRTContext RTContext, long step)
    {
      if (m_MessageDisplayed.Contains(step))
      {
        return DialogResult.None;
      }

      // The step is recorded before the message is built, so it counts as shown even if showing it
      // throws.
      m_MessageDisplayed.Add(step);

      // The text key is "LicenseTrialSessionStep" followed by the step. For step 1 the key is
      // LicenseTrialSessionStep1, and its {0} receives the formatted interval.
      string str = string.Format(GetLanguageText(RTContext, "LicenseTrialSessionStep"+step.ToString()), GetFormattedInterval(Interval));

      return RTContext.DisplayMessage(
        str,
        RTContext.GetAppropriateGuiLabel(),
        MessageBoxButtons.OK, 
        MessageBoxIcon.Question, 
        MessageBoxDefaultButton.Button1,
        string.Empty, string.Empty
        );
    }
    #endregion Protected Methods

    #region Public Methods

    /// <summary>
    /// Initialize current locale
    /// </summary>
    /// <param name="RTContext">RTContext is interface (as ExportAdapter) between Communication Dll and containing device dtm.</param>
    public void Initialize(CRTContext RTContext)
    {
      SetLanguageIntern(RTContext);
    }

    public void SetLanguage(CRTContext RTContext)
    {
      SetLanguageIntern(RTContext);
    }

    public DialogResult DisplayMessage(CRTContext RTContext)
    {
      // Uses ElapsedTimes, the number of counted elapses of the base timer, as the step number.
      return DisplayMessage(RTContext, ElapsedTimes);
    }

    /// <summary>
    /// The continue key shows a Yes/No question with the remaining interval. Every other key shows
    /// an OK message made of the cached expired text, a key-specific line and the step-2 text.
    /// </summary>
    public DialogResult DisplayMessage(CRTContext RTContext, string key)
    {
      string str = string.Empty;

      // the question whether to go on, with the time left
      if (key == cLicenseTrialSessionContinue)
      {
        return RTContext.DisplayMessage(
          string.Format(GetLanguageText(RTContext, key), GetFormattedInterval(Interval)),
          RTContext.GetAppropriateGuiLabel(),
          MessageBoxButtons.YesNo,
          MessageBoxIcon.Question,
          MessageBoxDefaultButton.Button1,
          string.Empty, string.Empty
          );
      }

      // Keys other than the two "no more" keys leave the middle line empty.
      switch (key)
      {
        case cLicenseTrialSessionNoMoreDTM:
          {
            str = m_LicenseTrialSessionNoMoreDTM;
            break;
          }
        case cLicenseTrialSessionNoMoreCom:
          {
            str = m_LicenseTrialSessionNoMoreCom;
            break;
          }
      }

      str = m_LicenseTrialSessionIsExpired + Environment.NewLine + str + Environment.NewLine + m_LicenseTrialSessionStep2;
      
      return RTContext.DisplayMessage(
        str,
        RTContext.GetAppropriateGuiLabel(),
        MessageBoxButtons.OK, 
        MessageBoxIcon.Question, 
        MessageBoxDefaultButton.Button1,
        string.Empty, string.Empty
        );
    }
    #endregion Public Methods

    #region Destructor
    protected override void Dispose(bool disposing)
    {
      if (!m_disposed)
      {
        try
        {
          if (disposing)
          {           
            // The list is cleared and released only when disposing is true. The base timer is
            // disposed in every case by the finally block.
            m_MessageDisplayed.Clear();
            m_MessageDisplayed = null;
          }
          m_disposed = true;
        }
        finally
        {
          base.Dispose(disposing);
        }
      }

    }
    #endregion Destructor
  }
}
