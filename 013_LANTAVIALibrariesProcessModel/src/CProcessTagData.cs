/*
 * Describes a process tag through its name, mode, data type, precision, address, start value and
 * scope, so that a tag can be created from the description. TagMode and TagDataType are derived by
 * parsing the string forms. CProcessSubMirrorTagDesc takes every value from an existing tag. By
 * returning itself from GetTagCreator, it makes creation clone that tag with its clone provider
 * instead of using the creator passed in. CProcessTagData is an abstract source of text, unit,
 * start value and range after a Select.
 */
using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    public abstract class CProcessTagDesc
    {
	/// <summary>
	/// By default the caller's creator is used unchanged.
	/// </summary>
	internal virtual IProcessTagCreator GetTagCreator(IProcessTagCreator creator)
	{
	    return creator;
	}

        public abstract string TagName { get;}
        public abstract string TagModeStr { get;}
	public virtual CProcessTag.eMode TagMode
	{
	    get
	    {
		return CProcessTag.ParseMode(TagModeStr);
	    }
	}
	public abstract string TagDataTypeStr { get;}

	public virtual TypeCode TagDataType
	{
	    get
	    {
		return CVariantValue.StringToType(TagDataTypeStr);
	    }
	}

	public virtual ICloneProvider CloneProvider
	{
	    get
	    {
		return null;
	    }
	}
        public abstract double Precision { get;}
	
	public abstract string TagAddress { get;}
        public abstract string StartValue { get;}
	
	public abstract CProcessTag.eScope Scope { get;}
    }

    public class CProcessSubMirrorTagDesc: CProcessTagDesc, IProcessTagCreator
    {
	public CProcessSubMirrorTagDesc(CProcessTag tag, ICloneProvider cloneProvider)
	{
	    m_Tag = tag;
	    m_CloneProvider = cloneProvider;
	}

	CProcessTag IProcessTagCreator.CreateTag(string tagName, TypeCode type)
	{
	    // Ignores the requested name and type and returns a clone of the mirrored tag.
	    return (CProcessTag)m_Tag.Clone(m_CloneProvider);
	}

	internal override IProcessTagCreator GetTagCreator(IProcessTagCreator creator)
	{
	    return this;
	}
	public override ICloneProvider CloneProvider {get {return m_CloneProvider;}}
	public override string TagName 
	{
	    get 
	    {
		// Without a tag, the description reports empty strings, type Object and precision 0.
		return m_Tag != null ? m_Tag.Name : string.Empty;
	    }
	}
	public override string TagModeStr 
	{
	    get 
	    {
		return m_Tag != null ? m_Tag.ModeString : string.Empty;
	    }
	}
	public override string TagDataTypeStr 
	{
	    get 
	    {
		return m_Tag != null ? m_Tag.DataType.ToString() : System.TypeCode.Object.ToString();
	    }
	}
	public override double Precision 
	{
	    get 
	    {
		return m_Tag != null ? m_Tag.Value.Precision : 0; 
	    }
	}
	
	public override string TagAddress 
	{
	    get 
	    {
		return m_Tag != null ? m_Tag.Address : string.Empty; 
	    }
	}
	public override string StartValue 
	{
	    get 
	    {
		// "#NDEF#" is the same marker that CProcessRange.Parse and TypeToParse treat as having no
		// value.
		return m_Tag != null ? m_Tag.Value.ToString() : "#NDEF#";
	    }
	}
	
	public override CProcessTag.eScope Scope 
	{
	    get 
	    {
		return m_Tag.Scope;
	    }
	}
	CProcessTag m_Tag = null;
	ICloneProvider m_CloneProvider = null;
    }

    public abstract class CProcessTagData
    {
        public abstract bool Select(string tagAddress, string blockRef);
        
	public abstract string Text { get; }	
	public abstract string Unit { get; }
        public abstract string StartValue { get; }
        public abstract string Range { get; }
    }    
}
