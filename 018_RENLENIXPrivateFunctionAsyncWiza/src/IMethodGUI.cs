using System;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Interface for access GUI content.
	/// </summary>
	public interface IMethodGUI
	{
		/// <summary>
		/// Delete all dynamically added GUI elements on UI.
		/// Default values shall be set for all input and selection elements.
		/// If no default value is defined, the value shall be set to 0.
		/// </summary>
		bool ResetGUI();
		
		/// <summary>
		/// Read/Write property for dynamic label on GUI.
		/// </summary>		
		string Label {get; set;}
		
		/// <summary>
		/// Read/Write property for dynamic outputfield on GUI.
		/// </summary>		
		string OutputField {get; set;}
			
		/// <summary>
		/// Add an input element on the GUI with defined label, unit next to the
		/// field and default value in the input field.
		/// </summary>
		/// <param name="aDefaultValue">Default value in string representation.</param>
		/// <param name="aInputFieldLabel">Label description.</param>
		/// <param name="aUnit">Unit description.</param>
		void SetInputField(string aDefaultValue, string aInputFieldLabel, string aUnit);

		/// <summary>
		/// Add an input element on the GUI with defined label, without unit and 
		/// default value.
		/// </summary>
		/// <param name="aDefaultValue">Default value in string representation.</param>
		/// <param name="aInputFieldLabel">Label description.</param>
		void SetInputField(string aDefaultValue, string aInputFieldLabel);

		/// <summary>
		/// Get the value of previously added input element on GUI.
		/// </summary>
		string GetInputFieldValue();

		/// <summary>
		/// Add a selection element on GUI with given selection items, label and 
		/// default selection.
		/// </summary>
		/// <param name="aValues">Array with items in string representation.</param>
		/// <param name="aDefIndex">Default index in Array of item.</param>
		/// <param name="aSelectionLabel">Label description.</param>
		void SetSelection(string[] aValues, int aDefIndex, string aSelectionLabel);
		
		/// <summary>
		/// Get the current selected item of previously added selection element.
		/// </summary>
		int GetSelection();

		// Add parameter to GUI. This mehtod is added here, because CComDTM object
		// is not used in private function DTM.
		bool ShowParameter(string aParName, bool bEditable, bool bCyclicUpdate);
		
		// Hide the parameter. This mehtod is added here, because CComDTM object
		// is not used in private function DTM.
		bool HideParameter(string aParName);
		
		/// <summary>
		/// Display a message box with given message. The caption of message box 
		/// sould be the name of function.
		/// </summary>
		/// <param name="aErrMessage">Message to be displayed.</param>
		void ErrorMessage(string aErrMessage);		
		
	};
	
}
