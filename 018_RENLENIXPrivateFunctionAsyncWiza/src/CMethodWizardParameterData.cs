using System;
using System.Globalization;

using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Parameter data of the method wizard.
	/// <description>
	/// The arguments of the private function are laid out as
	/// [0] function id of the user method (e. g. 1 = loop test),
	/// [1] type name of the user method class (assembly qualified),
	/// [2..] the device parameters the method reads and writes, each found by its communication item;
	/// with command 48 the last of them is the parameter that holds the command 48 response.
	/// </description>
	/// </summary>
	public class CMethodWizardParameterData : RENLENIX.PrivateFunction.Core.CParameterData
	{
		#region Private Data Members
		private const int	cArgFunctionId			= 0;
		private const int	cArgUserMethodClass		= 1;
		private const int	cArgParameterOffset		= 2;

		private bool		m_bWithCmd048				= false;
		private int			m_nFunctionId				= 0;
		private string		m_strUserMethodClassTypeName = string.Empty;
		private string		m_strCmd048CommunicationItem = string.Empty;
		private byte[]		m_Cmd048ByteArray			= new byte[0];
		private byte		m_LastResponseCode			= 0;
		private string		m_strLastResponseCodeText	= string.Empty;
		#endregion

		#region Constructor
		public CMethodWizardParameterData( IFunctionArgument[] a_args, IAppEnvironment a_env, bool withCmd048 )
		{
			m_bWithCmd048 = withCmd048;
			InitParameterData( a_args, a_env );
		}
		#endregion

		#region Properties
		public int FunctionId
		{
			get { return m_nFunctionId; }
		}

		public string UserMethodClassTypeName
		{
			get { return m_strUserMethodClassTypeName; }
		}

		public byte[] Cmd048ByteArray
		{
			get { return m_Cmd048ByteArray; }
		}

		public string Cmd048CommunicationItem
		{
			get { return m_strCmd048CommunicationItem; }
		}

		public byte LastResponseCode
		{
			get { return m_LastResponseCode; }
		}

		public string LastResponseCodeText
		{
			get { return m_strLastResponseCodeText; }
		}
		#endregion

		#region Overrides
		/// <summary>
		/// Splits the function arguments into the method header and the method parameters
		/// </summary>
		protected override bool InitializeParameterArgs( IFunctionArgument[] a_args )
		{
			m_nFunctionId = 0;
			m_strUserMethodClassTypeName = string.Empty;
			m_strCmd048CommunicationItem = string.Empty;
			m_ParameterArgs = new IFunctionArgument[0];

			if ( a_args == null || a_args.Length < cArgParameterOffset )
				return false;

			m_nFunctionId = a_args[cArgFunctionId].IntValue;
			m_strUserMethodClassTypeName = a_args[cArgUserMethodClass].Value;

			m_ParameterArgs = new IFunctionArgument[a_args.Length - cArgParameterOffset];
			Array.Copy( a_args, cArgParameterOffset, m_ParameterArgs, 0, m_ParameterArgs.Length );

			if ( m_bWithCmd048 && m_ParameterArgs.Length > 0 )
				m_strCmd048CommunicationItem = m_ParameterArgs[m_ParameterArgs.Length - 1].CommunicationItem;

			return true;
		}

		public override bool CopyDataTo( IFunctionArgument[] a_args, IAppEnvironment a_env )
		{
			if ( a_args == null || a_args.Length != m_ParameterArgs.Length + cArgParameterOffset )
				return false;

			for ( int i = 0; i < m_ParameterArgs.Length; i++ )
				a_args[i + cArgParameterOffset] = m_ParameterArgs[i];

			return true;
		}

		public override bool CopyDataFrom( IFunctionArgument[] a_args, IAppEnvironment a_env )
		{
			if ( a_args == null || a_args.Length != m_ParameterArgs.Length + cArgParameterOffset )
				return false;

			Array.Copy( a_args, cArgParameterOffset, m_ParameterArgs, 0, m_ParameterArgs.Length );
			m_Env = a_env;
			return true;
		}
		#endregion

		#region Communication results
		/// <summary>
		/// Takes the value and the response of a read communication item
		/// </summary>
		public void ApplyReadItemDatas( IReadItemEventArgs a_args )
		{
			ApplyResponse( a_args );

			int index = 0;
			if ( !FindIndex( a_args.Item, ref index ) )
				return;

			m_ParameterArgs[index].Value = a_args.Value;

			if ( a_args.Item == m_strCmd048CommunicationItem )
				m_Cmd048ByteArray = ParseByteArray( a_args.Value );
		}

		/// <summary>
		/// Takes the response of a communication item: read, written or refused
		/// </summary>
		public void ApplyResponse( ICommunicationItemEventArgs a_args )
		{
			int[] responseCode = a_args.ResponseCode;
			m_LastResponseCode = ( responseCode != null && responseCode.Length > 0 ) ? (byte)responseCode[0] : (byte)0;
			m_strLastResponseCodeText = ( a_args.ResponseCodeText != null ) ? a_args.ResponseCodeText : string.Empty;
		}

		/// <summary>
		/// Reads the bytes of a response given as hexadecimal pairs (blanks between them are allowed)
		/// </summary>
		private static byte[] ParseByteArray( string value )
		{
			if ( value == null )
				return new byte[0];

			string hex = value.Replace( " ", string.Empty );
			byte[] data = new byte[hex.Length / 2];
			for ( int i = 0; i < data.Length; i++ )
			{
				if ( !byte.TryParse( hex.Substring( 2 * i, 2 ), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out data[i] ) )
					return new byte[0];
			}
			return data;
		}
		#endregion
	}
}
