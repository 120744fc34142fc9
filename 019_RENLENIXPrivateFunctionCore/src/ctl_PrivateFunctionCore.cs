using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;
using LANTAVIA.Libraries.EventLog;

namespace RENLENIX.PrivateFunction.Core
{
  /// <summary>
  /// Basisklasse für frei konvertierbare Funktionen
  /// </summary>
  public class ctl_PrivateFunctionCore : UserControl, IExternGUIControl
  {
    #region -const-

    private const string DATABASEVERSION = "1.0.0";

    #endregion

    #region -events-

    public event UpdateDataEventHandler updateDataEvent;
    
    #endregion


    #region Disposing
    /// <summary>
    /// Fügt sich korrekt in den Dispose-Mechanismus der Komponente ein
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (disposing)
        {
          if (components != null)
          {
            components.Dispose();
          }

          if (m_Communication != null)
          {
            m_Communication.Disconnect();
            m_Communication.CommunicationResponse -= new CCommunication2.CommResponseDelegate(this.Communication_Response);
            m_Communication.CommunicationProgress -= new CCommunication2.CommProgressDelegate(this.Communication_Progress);
            m_Communication.CommunicationAbort -= new CCommunication2.CommAbortDelegate(this.Communication_Abort);

            m_Communication.Dispose();
          }

          if (m_Database != null)
            m_Database.CloseDatabase();
          if (m_LanguageTable != null)
            m_LanguageTable.CloseDB();
        }

        m_bInitialized = false;

        base.Dispose(disposing);
      }
      catch (Exception ex)
      {
        OutputException(ex);
      }
    }
    #endregion Disposing

    #region  Winform Designer generated code

    /// <summary>
    /// Erforderliche Methode für die Designerunterstützung. 
    /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
    /// </summary>
    private void InitializeComponent()
    {
      // 
      // ctl_PrivateFunctionCore
      // 
      this.Name = "ctl_PrivateFunctionCore";
      this.Load += new System.EventHandler(this.ctl_PrivateFunctionCore_Load);

    }
    #endregion


    /// <summary>
    /// Deklaration der Container
    /// </summary>
    private System.ComponentModel.Container components = null;

    #region Variablen der Basisklasse

    protected CDatabase m_Database = null;					// local database
    protected CLanguageTable m_LanguageTable = null;

    protected CCommunication2 m_Communication = null;	// Communication interface class

    protected IAppEnvironment m_Env = null;
    protected IFunctionArgument[] m_Args = null;

    protected bool m_bInitialized = false;					// has class been initialized yet

    protected bool m_bAutoconnect = false;

    #endregion

    #region >> Construtor <<
    /// <summary>
    /// Konstruktor
    /// </summary>
    protected ctl_PrivateFunctionCore()
      : base()
    {
      //
      //Erforderlich zum Unterstützen von Formulardesigner
      //
      InitializeComponent();
    }

    protected ctl_PrivateFunctionCore(bool bAutoconnect)
      : this()
    {
      this.m_bAutoconnect = bAutoconnect;
    }
    #endregion

    #region -static functions-

    /// <summary>
    /// Get database name from namespace
    /// </summary>
    protected static string DatabaseNameFomNamespace(IExternGUIControl control)
    {
      string s = control.GetType().Namespace;

      if (!s.StartsWith("RENLENIX.PrivateFunction"))
        return string.Empty;

      string[] tmp = s.Split('.');

      return "DTM" + tmp[3];

    }

    /// <summary>
    /// Get database name from class name
    /// </summary>
    protected static string DatabaseNameFomClassname(IExternGUIControl control)
    {
      string s = control.GetType().ToString();

      string[] tmp = s.Split('.');

      s = tmp[tmp.Length - 1];

      if (!s.StartsWith("ctl_"))
        return string.Empty;

      return "DTM" + s.Remove(0,4);

    }

    #endregion

    #region -Protected functions-

    /// <summary>
    /// Example for conventionally setting the database
    /// </summary>
    protected virtual bool Initialize(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
      try
      {
        string databasename = GetDatabaseName();
        if ((databasename != null) && (databasename.Length > 0))
        {
          string s = databasename + ".xml";
          m_Database = new CDatabase(s, GetDatabaseVersion(), a_env.AppPath, a_env);
          m_Database.OpenDatabase();

          // init language table per database, rename the language
          // tables in the database to language keys

          m_LanguageTable = new CLanguageTable(m_Database,GetLanguageTableName());
          m_LanguageTable.SetLanguage(a_env.Language);


        }

        // store the environment for lifetime usage if required
        m_Env = a_env;
        // store the arguments in lifetime scope
        m_Args = a_args;
              

        // init the communication class (open communication when it is necessary)
        m_Communication = new CCommunication2(a_env, true, true);		// create and open communication
        m_Communication.CommunicationResponse += new CCommunication2.CommResponseDelegate(this.Communication_Response);
        m_Communication.CommunicationProgress += new CCommunication2.CommProgressDelegate(this.Communication_Progress);
        m_Communication.CommunicationAbort += new CCommunication2.CommAbortDelegate(this.Communication_Abort);

        m_bInitialized = true;
        return true;

      }
      catch (Exception ex)
      {
        OutputException(ex);
        return false;
      }
    }

    protected void UpdateLanguage(string langId)
    {
      if (m_LanguageTable == null) return;

      try
      {
        m_LanguageTable.SetLanguage(langId);
        m_LanguageTable.TranslateControls(this.Controls);
        UpdateLanguage(true);						// reset controls when new language is set
      }
      catch (Exception ex)
      {
        OutputException(ex);
      }
    }

    /// <summary>
    /// Ausgabe der Details des Exceptions in einer MessageBox
    /// </summary>
    protected void OutputException(Exception ex)
    {
      // Trace exception
      CTraceLog.TraceErrorException(ex);

      string s = string.Format("Exception occured in {0}: {1}\r\n\r\nStack:\r\n{2}", ex.Source, ex.Message, ex.StackTrace);
      if (m_Env != null)
        m_Env.ShowMessage(s, m_Env.AppropriateGuiLabel, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);

    }

    /// <summary>
    /// Returns the database name of the derived object
    /// </summary>
    protected virtual string GetDatabaseName()
    {
      return String.Empty;
    }

    protected virtual string GetDatabaseVersion()
    {
      string databasename = GetDatabaseName();
      if (databasename == string.Empty)
        return string.Empty;
      return DATABASEVERSION;
    }

    /// <summary>
    /// Returns the databasename plus a "_" when a database name is found
    /// Override to set something else
    /// </summary>
    protected virtual string GetLanguageTableName()
    {
      string dbname = GetDatabaseName();
      if (dbname != string.Empty)
        dbname += "_";
      return dbname;
    }

    /// <summary>
    /// Wrapper für die events updateDataEvent
    /// </summary>
    protected virtual void TriggerExternal()
    {
      if (updateDataEvent != null)
        updateDataEvent(this, new EventArgs());
    }

    protected virtual void UpdateLanguage(bool showInfoMsgBox)
    {
      
    }

    #endregion

    #region -Public functions-

    public virtual bool Connect(ICommunication a_comm, IFunctionArgument[] a_args)
    {
      if (!m_bInitialized) return false;
      try
      {
        if (a_comm == null)
          return false;

        if (m_Communication.IsConnected)
          return true;
        return m_Communication.Connect(a_comm);
      }
      catch (Exception ex)
      {
        OutputException(ex);
        return false;
      }
    }

    public virtual bool Disconnect()
    {
      if (!m_bInitialized) return false;
      try
      {

        if (!m_Communication.IsConnected)
          return true;

        return m_Communication.Disconnect();
      }
      catch (Exception ex)
      {
        OutputException(ex);
        return false;
      }
    }

    /// <summary>
    /// Gets the autoconnect mode
    /// </summary>
    public virtual bool Autoconnect
    {
      get { return m_bAutoconnect; }
    }


    #region Communication

    protected virtual void Communication_Response(CTransaction[] a_Transactions)
    {
      if (!m_bInitialized) return;
      try
      {
        TriggerExternal();
      }
      catch (Exception ex)
      {
        OutputException(ex);
      }
    }

    protected virtual void Communication_Progress(CTransaction a_curTransaction, IFunctionArgument a_curArg, int aPercent)
    {
      // Communication progress update
      if (!m_bInitialized) return;
    }


    protected virtual void Communication_Abort(CTransaction[] a_Transactions, CTransaction a_curTransaction,
      IFunctionArgument a_curArg, CCommunication2.AbortReason aAbortReason)
    {
      // Communication abort
      if (!m_bInitialized) return;
      try
      {
        TriggerExternal();
      }
      catch (Exception ex)
      {
        OutputException(ex);
      }
    }

    #endregion



    public virtual bool Close()
    {
      if (!this.m_bInitialized) return true;
      try
      {
        Dispose(true);
        return true;
      }
      catch (Exception ex)
      {
        OutputException(ex);
        return false;
      }
    }


    public virtual void SetLanguage(string a_strLanguage)
    {
      // handle the language sets for displayed objects
      if (!m_bInitialized) return;
      try
      {
        UpdateLanguage(a_strLanguage);
      }
      catch (Exception ex)
      {
        OutputException(ex);
      }
    }


    /// <summary>
    /// updates the internal data of the external control from the environment
    /// has to be overriden by the derived class for specific functionality
    /// </summary>
    public virtual void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
    {
      // handle the parameter sets
      if (!m_bInitialized) return;

    }

    /// <summary>
    /// updates the external control
    /// </summary>
    public virtual void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
    {
      if (!m_bInitialized) return;

      try
      {

        // check for connect/disconnect of interface
        if ((a_env.Communication != null) != m_Communication.IsConnected)
        {
          // the connection has changed
          if (a_env.Communication == null)
            // disconnect old data
            Disconnect();
          else if (this.Autoconnect)
          // connect
            Connect(a_env.Communication, a_parameters);
        }

      }
      catch (Exception ex)
      {
        OutputException(ex);
      }

    }


    public virtual Control ExternControl
    {
      get { return this; }
    }


    /// <summary>
    /// obsolet
    /// dummy accessor
    /// </summary>
    public virtual bool Locked
    {
      get { return false; }
      set { }
    }

    #endregion

    private void ctl_PrivateFunctionCore_Load(object sender, EventArgs e)
    {
            if (m_LanguageTable != null)
                UpdateLanguage(false);
    }


  }
}
