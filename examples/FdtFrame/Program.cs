// The start: the part of an FDT frame and no more. It creates the DTM as a frame does (by its
// ProgId), hands it a container, asks for its device type and creates an instance of it, hands
// it the HART channel, lists its functions and opens the GUI control of one in a window. At each
// step it prints what the DTM answers.

using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml;
using HartChannel;
using Jigfdt.Fdt100;
using MIDETRA.DTM.FDT.Runtime;

namespace FdtFrame
{
	internal static class Program
	{
		private const string DtmProgId = "RENLENIXPrinovelGenHART.CDtmMain";
		private const string SystemTag = "FdtFrame.DTM1";
		private const string FdtNamespace = "x-schema:FDTDataTypesSchema.xml";
		private const string UserInformation = "<FDT><UserInformation userLevel=\"planningEngineer\" name=\"FdtFrame\"/></FDT>";
		private const string OperationState = "<FDT xmlns:ops=\"x-schema:FDTOperationPhaseSchema.xml\" ops:operationPhase=\"engineering\"/>";
		private const string FunctionCall = "<FDT xmlns:func=\"x-schema:DTMFunctionCallSchema.xml\" xmlns:ops=\"x-schema:FDTOperationPhaseSchema.xml\">" +
			"<FDTFunctionCall func:functionId=\"{0}\" ops:operationPhase=\"engineering\"/></FDT>";

		/// <summary>0: the GUI was opened and closed; 1: the DTM refused a step.</summary>
		[STAThread]
		private static int Main()
		{
			int result = Run();
			Say("End ({0}).", result);
			// the DTM's remoting channel and timers do not end the process by themselves
			Environment.Exit(result);
			return result;
		}

		private static int Run()
		{
			Type dtmClass = CreateObjectClass(DtmProgId);
			Say("CreateObject(\"{0}\"): {1}", DtmProgId, dtmClass == null ? "no class has this ProgId" : dtmClass.FullName);
			if (dtmClass == null)
				return 1;
			IDtm dtm = (IDtm)Activator.CreateInstance(dtmClass);

			CFrameContainer container = new CFrameContainer();
			Say("Environment(\"{0}\", container) = {1}", SystemTag, dtm.Environment(SystemTag, container));
			Say("Config(user information) = {0}", dtm.Config(UserInformation));

			XmlDocument information = new XmlDocument();
			information.LoadXml(dtm.GetInformation(string.Empty));
			XmlNamespaceManager fdt = new XmlNamespaceManager(information.NameTable);
			fdt.AddNamespace("fdt", FdtNamespace);
			XmlElement deviceType = (XmlElement)information.SelectSingleNode("//fdt:DtmDeviceType", fdt);
			Say("GetInformation: device type \"{0}\"", deviceType.SelectSingleNode("fdt:VersionInformation/@name", fdt).Value);

			bool created = dtm.InitNew("<FDT xmlns:fdt=\"" + FdtNamespace + "\">" + deviceType.OuterXml + "</FDT>");
			Say("InitNew(device type) = {0}", created);
			if (!created)
			{
				Say("The DTM refused to create the device instance (its messages above say why).");
				Say("PrepareToRelease() = {0}", dtm.PrepareToRelease());
				return 1;
			}

			CHartChannel channel = new CHartChannel(new CHartDevice(Path.Combine(XMLDataPath(), "DTMCommands.xml")));
			Say("SetCommunication(HART channel) = {0}", dtm.SetCommunication(channel));

			XmlDocument functions = new XmlDocument();
			functions.LoadXml(dtm.GetFunctions(OperationState));
			Say("GetFunctions(engineering):");
			XmlElement guiFunction = null;
			foreach (XmlElement status in functions.SelectNodes("//Status"))
			{
				XmlElement function = (XmlElement)status.ParentNode;
				Say("  {0,3} {1,-20} enabled={2} hidden={3}", function.GetAttribute("functionId"), function.GetAttribute("name", FdtNamespace),
					status.GetAttribute("enabled"), status.GetAttribute("hidden"));
				bool hasGui = function.LocalName == "StandardFunction" || function.GetAttribute("hasGUI") == "1";
				if (guiFunction == null && hasGui && status.GetAttribute("enabled") == "1" && status.GetAttribute("hidden") != "1")
					guiFunction = function;
			}
			XmlAttribute defaultId = (XmlAttribute)functions.SelectSingleNode("//@defaultFunctionId");
			if (defaultId != null)
				guiFunction = (XmlElement)functions.SelectSingleNode("//*[@functionId='" + defaultId.Value + "']");
			if (guiFunction != null)
				OpenGui(dtm, container, guiFunction.GetAttribute("functionId"), guiFunction.GetAttribute("name", FdtNamespace));

			Say("ReleaseCommunication() = {0}", dtm.PrepareToReleaseCommunication() && dtm.ReleaseCommunication());
			Say("PrepareToRelease() = {0}", dtm.PrepareToRelease());
			return 0;
		}

		/// <summary>
		/// Opens the control that the DTM names for the function in a window, until the window is
		/// closed.
		/// </summary>
		private static void OpenGui(IDtm dtm, CFrameContainer container, string functionId, string name)
		{
			CRTContext context = ((CRTDtmInterface)dtm).RTContext;
			string functionCall = string.Format(FunctionCall, functionId);
			CRTFunctionCall call = new CRTFunctionCall();
			call.ReadXML(functionCall, context);
			Type controlClass = context.FunctionMan.GetActiveXControl(call);
			Say("GUI control of function {0} ({1}): {2}", functionId, name, controlClass == null ? "none" : controlClass.FullName);
			if (controlClass == null)
				return;

			Control control = (Control)Activator.CreateInstance(controlClass);
			IDtmActiveXControl activeX = (IDtmActiveXControl)control;
			Form window = new Form();
			window.Text = name;
			window.Width = 1000;
			window.Height = 700;
			control.Dock = DockStyle.Fill;
			window.Controls.Add(control);
			container.Window = window;
			string invokeId = CRTContext.CreateInvokeId();
			window.Load += delegate { Say("Init(function {0}) = {1}", functionId, activeX.Init(invokeId, functionCall, dtm)); };
			window.FormClosing += delegate { Say("PrepareToRelease() of the GUI = {0}", activeX.PrepareToRelease()); };
			Say("The window \"{0}\" is open; close it to go on.", name);
			Application.Run(window);
		}

		/// <summary>
		/// The class that CreateObject makes for the ProgId: there is no COM here, so it is the class
		/// of the program's assemblies (those beside it) whose ProgId or full name is the one given.
		/// </summary>
		private static Type CreateObjectClass(string progId)
		{
			foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
			{
				try
				{
					Assembly.Load(AssemblyName.GetAssemblyName(file));
				}
				catch (Exception)
				{
					// not an assembly the program can load
				}
			}
			foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
			{
				Type[] types;
				try
				{
					types = assembly.GetTypes();
				}
				catch (ReflectionTypeLoadException e)
				{
					types = e.Types;
				}
				foreach (Type type in types)
				{
					if (type == null || !type.IsClass)
						continue;
					ProgIdAttribute attribute = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute), false);
					if ((attribute != null && attribute.Value == progId) || type.FullName == progId)
						return type;
				}
			}
			return null;
		}

		/// <summary>The XMLData folder of the first folder above the program that holds one.</summary>
		private static string XMLDataPath()
		{
			for (DirectoryInfo folder = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); folder != null; folder = folder.Parent)
			{
				string path = Path.Combine(folder.FullName, "XMLData");
				if (Directory.Exists(path))
					return path;
			}
			throw new DirectoryNotFoundException("XMLData");
		}

		internal static void Say(string format, params object[] args)
		{
			Console.WriteLine(format, args);
		}
	}

	/// <summary>The frame's container services: it prints what the DTM tells the frame.</summary>
	internal sealed class CFrameContainer : IFdtContainer
	{
		/// <summary>The window of the open GUI control.</summary>
		public Form Window;

		private static void Tell(string format, params object[] args)
		{
			Program.Say("  DTM > " + format, args);
		}

		public void OnErrorMessage(string systemTag, string errorMessage)
		{
			Tell("error message: {0}", errorMessage);
		}

		public bool SaveRequest(string systemTag) { Tell("SaveRequest"); return true; }
		public bool LockDataSet(string systemTag) { Tell("LockDataSet"); return true; }
		public bool UnlockDataSet(string systemTag) { Tell("UnlockDataSet"); return true; }
		public void OnFunctionChanged(string systemTag) { Tell("OnFunctionChanged"); }

		public bool CloseActiveXControlRequest(string invokeId)
		{
			Tell("CloseActiveXControlRequest({0})", invokeId);
			if (Window != null)
				Window.BeginInvoke(new MethodInvoker(Window.Close));
			return true;
		}

		public void OnApplicationClosed(string invokeId) { Tell("OnApplicationClosed({0})", invokeId); }
		public void OnInvokedFunctionFinished(string invokeId, bool success) { Tell("OnInvokedFunctionFinished({0}, {1})", invokeId, success); }
		public void OnUploadFinished(string invokeId, bool success) { Tell("OnUploadFinished({0}, {1})", invokeId, success); }
		public void OnDownloadFinished(string invokeId, bool success) { Tell("OnDownloadFinished({0}, {1})", invokeId, success); }
		public void OnProgress(string systemTag, string title, short percent, bool show) { }
		/// <summary>This frame holds one DTM only.</summary>
		public object GetDtmForSystemTag(string systemTag) { return null; }
		public bool ReleaseDtmForSystemTag(string systemTag) { return false; }
		public void OnAuditTrailEvent(string systemTag, string auditTrailEvent) { Tell("audit trail: {0}", auditTrailEvent); }
		public bool OnStartTransaction(string systemTag) { return true; }
		public bool OnEndTransaction(string systemTag) { return true; }
		public void OnItemListResponse(string invokeId, string response) { }
		public void OnReadResponse(string invokeId, string response) { }
		public void OnWriteResponse(string invokeId, string response) { }
		public void OnDeviceItemListChanged(string systemTag) { }
		public void OnInstanceItemListChanged(string systemTag) { }
	}
}
