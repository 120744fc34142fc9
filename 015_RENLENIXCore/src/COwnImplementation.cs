/*
 * Provides three extensions: a table dependency that remembers the view property it was parsed
 * for, a dependency parser that turns VIEWPROPERTY entries naming a database table into such
 * dependencies, and an application environment that answers two string tokens. The parser's static
 * constructor registers its creator with the base parser, which calls CreateViewProperty and then
 * the overridden ParseViewProperty. The environment returns either an eleven-element array of
 * license details or a marshalable wrapper around a persisted hashtable; it passes itself and a
 * server to the protected constructor when cloned.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.VirtDatabase;

using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Model.DataModel;
using MIDETRA.DTM.Model.DataServer;
using MIDETRA.DTM.PrivateFunctions;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.Signature;
using LANTAVIA.Libraries.EventLog;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.Model;

namespace RENLENIX.Core
{
	#region CViewTableDepend

	/// <summary>
	/// Table dependency that also carries the name of the view property it was built for, exposed
	/// only through the explicit IViewPropertyDepend implementation.
	/// </summary>
	public class CViewTableDepend : CProcessDependTableDepend, MIDETRA.DTM.Model.DataModel.IViewPropertyDepend
	{
		#region Field

		private string m_Property= string.Empty;

		#endregion Field

		#region Constructor

		public CViewTableDepend(string property, string name, LANTAVIA.Libraries.ProcessModel.CProcessDependTable dependTable)
			: base(name, dependTable)
		{
			// Kept as given; a null argument is stored unchanged.
			m_Property= property;
		}

		#endregion Constructor

		#region IViewPropertyDepend Member

		string IViewPropertyDepend.Property{
			get { return m_Property;}
		}

		#endregion


	}
	#endregion CViewTableDepend

	#region CDependParser
	public class CDependParser: CZenvitecDependParser
	{
		#region Override
		/// <summary>
		/// Maps the item name VIEWPROPERTY to its creator. It is registered under the "Variant"
		/// group in the static constructor.
		/// </summary>
		private static TItem[] m_gVariantTable= new TItem[] { 
															new TItem("VIEWPROPERTY", new CreatorDelegate(CreateViewProperty)),
														 };

		/// <summary>
		/// Runs once, before the type is first used, so the creator is registered before any
		/// instance parses.
		/// </summary>
		static CDependParser()
		{
			AddCreators("Variant", m_gVariantTable);
		}

		public CDependParser(CZenvitecModelDatabase modelDatabase, IDependParseProvider parseProvider, IEventLog eventLog)
			: base(modelDatabase, parseProvider, eventLog)
		{
		}

		private static CProcessDepend CreateViewProperty(CZenvitecDependParser parser, string[] args, CParameter param, string property, CProcessDepend[] dependencies)
		{
			// The cast means this creator only works when the parser passed in is a CDependParser.
			// The first argument is used as the relation, so args must hold at least one element.
			return ((CDependParser)parser).ParseViewProperty(property, args[0]);
		}

		/// <summary>
		/// Parse a view dependencie from desired variable.
		/// </summary>
		/// <param name="property">the name attribute from desired variable in device catalog.</param>
		/// <param name="relation">the wert attribute from view property in device catalog.</param>
		/// <returns>
		/// A <see cref="CProcessDepend"/> instance.
		/// </returns>
		protected override CProcessDepend ParseViewProperty(string property, string relation)
		{
			// A relation without "&" that names an existing table, for example "Units", becomes a
			// CViewTableDepend over the parsed table. All other relations go to the base parser.
			if((relation.IndexOf("&")== -1) && Database.ContainsTable(relation))
			{
				CProcessDependTable processDependTable= ParseTable(relation, string.Empty, true);
				return new CViewTableDepend(property, relation, processDependTable);
			}
			else
			{
				return base.ParseViewProperty(property,relation);
			}
		}

		/// <summary>
		/// Expands "&amp;start:count" into a comma list. For "&amp;1:2": start 1 and count 2 give
		/// "&amp;1," then "&amp;1,&amp;2,", so the result is "&amp;1,&amp;1,&amp;2,". The prefix
		/// "&amp;T" is kept the same way. Items without "&amp;", items with other than one colon,
		/// and numbers that fail to parse are returned unchanged.
		/// </summary>
		protected string Extend(string item)
		{
			try
			{
				//treat item like &1:2 
			if(item.StartsWith("&"))
			{
				string[] extendArgs= item.Split(':');
				if(extendArgs.Length != 2)
					return item;
				
				// Checked before the plain "&" so that the T stays part of the prefix and is not
				// left in the number.
				string andConstant = item.StartsWith("&T")?"&T":"&";
				string range= extendArgs[0].Replace(andConstant, string.Empty);
				int start= int.Parse(range);
				int count= int.Parse(extendArgs[1]);
				string result= extendArgs[0] +",";
		
				for(int n= 0; n < count; n++)
				{
					result+= andConstant + start.ToString()+",";
					start++;
				}

				return result;
			}
			}
			catch(Exception)
			{
				return item;
			}

			return item;
		}
		#endregion
	}
	#endregion CDependParser

	#region CAppEnvironment

	public class CAppEnvironment: CDtmAppEnvironment
	{
		protected CAppEnvironment(CAppEnvironment aEnvironment, ICommunication aServer)
			: base(aEnvironment,aServer)
		{		
		}
	
		public CAppEnvironment(CRTContext rtContext)
			: base(rtContext)
		{
		}

		/// <summary>
		/// Both recognised tokens are matched by exact string equality. Any other token yields
		/// null.
		/// </summary>
		public override object GetObjectFromToken(string a_strToken)
		{
			object result=null;
			if (a_strToken == "PrivateFunction.Core.LicenseInformation")
			{
				//Product, Version, Licensee, Copyright, Company, City, Country, LicenseeUrl, IsStandard, RemainingTrialDay
				CDtmCoreDevice coreInterface = (CDtmCoreDevice)m_RtContext.DtmInterface;
		
				CTransServer server= (CTransServer)coreInterface.DataServer;
				ILicenseProvider licensor= server;
      
				CLicenseProvider provider= licensor.Licensor;
				CLicenseModule module= server.GetLicenseModule("General");
				CAssemblyInfoReader assemblyReder= new CAssemblyInfoReader(m_RtContext.DtmInterface.GetType().Assembly);
				
				// without a licence module the DTM is unlicensed
				bool isStandard= (module != null) && module.IsAtLeastGranted("Standard");
				string product= provider.Product;
				string version= assemblyReder.Version;
				// Without a license module the right falls back to the unlicensed constant, and
				// isStandard is false.
				string right= (module != null) ? module.Right : CDeviceTypeModule.cUnlicensed;
				string licensee= ((CLicense)licensor.Licensee).Name;
				string copyright= assemblyReder.Copyright;
				string company= provider.Company;
				string city= provider.City;
				string country= provider.Country;
				string pageMainCompany= provider.LicenseeUrl;
				string remainingTrialDays= string.Empty;

				// Trial days are computed only when the license is not Standard and the device's
				// ProhibitModel is eConfigure. Otherwise the last array slot stays an empty
				// string.
				if(((isStandard== false)&&(coreInterface.ProhibitModel== ProhibitModels.eConfigure)))
				{
					////only for real trial version
					int elapsedTrialDays=0;
					try
					{
						// If this throws, the error is logged and elapsedTrialDays stays 0, which
						// is then handled as if no trial days had passed.
						elapsedTrialDays= LANTAVIA.Libraries.Signature.CTrialDays.GetElapsedTrialDays(provider.Company,provider.Product);
					}
					catch(Exception ex)
					{
						LogErrorMessage(ex.Message + Environment.NewLine+ ex.StackTrace);
					}
				
					TrialLicenseErrors trialLicenseErrors= CTrialDays.ElapsedTrialDaysToTrialLicenseErrors(elapsedTrialDays);
					string errMsgKey= CTrialDays.TrialLicenseErrorsToMessageKey(trialLicenseErrors);
					if(errMsgKey != string.Empty)
						LogErrorMessage(server.GetAllDictonaryText(errMsgKey));
				
					remainingTrialDays= CTrialDays.RemainingTrialDays(elapsedTrialDays).ToString();
				}

			
				string[] arr1= new string[11];             
				arr1[0]= product;
				arr1[1]= version;
				arr1[2]= right;
				arr1[3]= licensee;
				arr1[4]= copyright;
				arr1[5]= company;
				arr1[6]= city;
				arr1[7]= country;             
				arr1[8]= pageMainCompany;
				arr1[9]= isStandard.ToString();
				arr1[10]= remainingTrialDays;

				
				result= arr1;
			}
			else if(a_strToken == "PrivateFunction.Core.PersistentData")
			{
				Hashtable hstable= (Hashtable)m_RtContext.PersistMan.ReadProperty(a_strToken,null);
				if(hstable== null)
				{
					// On first use an empty hashtable is written and read back. The last argument
					// is the negation of the data state's HaveLocked flag.
					m_RtContext.PersistMan.WriteProperty(a_strToken, new Hashtable(),null, !m_RtContext.DtmDataState.HaveLocked);
					hstable= (Hashtable)m_RtContext.PersistMan.ReadProperty(a_strToken,null);	
				}
				// The raw hashtable is wrapped in a MarshaledHashtable before it is returned.
				MarshaledHashtable temp= new MarshaledHashtable(hstable);
				result= temp;
			}
			else
			{
				result= null;
			}
			return result;
		}

		public override MIDETRA.DTM.Model.DataModel.CAppEnvironment Clone(ICommunication aServer)
		{
			return new CAppEnvironment(this, aServer);
		}
	}

#endregion CAppEnvironment
}
