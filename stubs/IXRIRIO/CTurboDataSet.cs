// Stand-in for IXRIRIO.TurboDataSet.CTurboDataSet of the vendor library IXRIRIO, written from
// the project's calls (009 CZenvitecDatabase, 019 CBufferedZenvitecDatabase): a named set of
// named string tables (CTurboDataTable), read from and saved to XML.
//
// The XML form (one file = one data set = one device database):
//
//   <?xml version="1.0" encoding="utf-8"?>
//   <DataSet name="CL.PS.1.0">
//     <Table name="_VERSION">
//       <Column name="ID"/>
//       <Column name="version"/>
//       <Row><Col name="ID">1</Col><Col name="version">1.0</Col></Row>
//     </Table>
//   </DataSet>
//
// - DataSet: the root; its name attribute is the data set's name (may be left out: empty).
// - Table: one table a name; names are unique within the set and compare exactly.
// - Column: the table's columns in order; names are unique within the table and compare exactly.
//   A table keeps its columns even when it has no rows.
// - Row: one row a Row element, in the table's order. Each Col element gives the cell of the
//   column it names; its text is the value, taken as written (spaces are kept). A cell without
//   a Col element is empty. A Col naming a column that no Column element declares appends that
//   column to the table.
// - Any other element, a missing name attribute, or a name given twice is an error
//   (readXml throws and the set is left empty).
// saveXml writes the same form, with Col elements for the non-empty cells only.

using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace IXRIRIO.TurboDataSet
{
	/// <summary>
	/// A named set of named string tables, read from and saved to XML.
	/// </summary>
	public class CTurboDataSet
	{
		private const string DATASET = "DataSet";
		private const string TABLE = "Table";
		private const string COLUMN = "Column";
		private const string ROW = "Row";
		private const string COL = "Col";
		private const string NAME = "name";

		private string m_strName = string.Empty;
		private List<CTurboDataTable> m_Tables = new List<CTurboDataTable>();

		/// <summary>
		/// Creates an empty data set.
		/// </summary>
		public CTurboDataSet()
		{
		}

		/// <summary>
		/// Name of the data set.
		/// </summary>
		public string name
		{
			get { return m_strName; }
			set { m_strName = value ?? string.Empty; }
		}

		/// <summary>
		/// The table of the given name, null when the set holds none.
		/// </summary>
		public CTurboDataTable getTable(string astrName)
		{
			foreach (CTurboDataTable table in m_Tables)
			{
				if (table.name == astrName)
					return table;
			}
			return null;
		}

		/// <summary>
		/// Adds a table to the set under the given name, which becomes the table's name.
		/// </summary>
		public void addTable(CTurboDataTable aTable, string astrName)
		{
			if (aTable == null)
				throw new ArgumentNullException("aTable");
			if (astrName == null)
				throw new ArgumentNullException("astrName");
			if (getTable(astrName) != null)
				throw new ArgumentException("Table " + astrName + " already exists in data set " + m_strName);
			aTable.name = astrName;
			m_Tables.Add(aTable);
		}

		#region Read

		/// <summary>
		/// Replaces the content of this set with the data set of an XML file.
		/// </summary>
		public void readXml(string astrFilename)
		{
			XmlDocument document = new XmlDocument();
			document.PreserveWhitespace = true;
			document.Load(astrFilename);
			Read(document);
		}

		/// <summary>
		/// Replaces the content of this set with the data set of an XML text.
		/// </summary>
		public void readXml(TextReader aReader)
		{
			XmlDocument document = new XmlDocument();
			document.PreserveWhitespace = true;
			document.Load(aReader);
			Read(document);
		}

		private void Read(XmlDocument aDocument)
		{
			m_strName = string.Empty;
			m_Tables.Clear();
			try
			{
				XmlElement root = aDocument.DocumentElement;
				Expect(root, DATASET);
				m_strName = root.GetAttribute(NAME);
				foreach (XmlElement tableElement in Elements(root))
				{
					Expect(tableElement, TABLE);
					CTurboDataTable table = new CTurboDataTable();
					foreach (XmlElement element in Elements(tableElement))
					{
						if (element.Name == COLUMN)
							table.addColumn(Name(element));
						else
						{
							Expect(element, ROW);
							ReadRow(table, element);
						}
					}
					addTable(table, Name(tableElement));
				}
			}
			catch
			{
				m_strName = string.Empty;
				m_Tables.Clear();
				throw;
			}
		}

		private static void ReadRow(CTurboDataTable aTable, XmlElement aRowElement)
		{
			aTable.addRow();
			int nRow = aTable.getRowCount() - 1;
			foreach (XmlElement cell in Elements(aRowElement))
			{
				Expect(cell, COL);
				string strColumn = Name(cell);
				if (!aTable.containsColumn(strColumn))
					aTable.addColumn(strColumn);
				aTable.setItem(aTable.indexOfColumn(strColumn), nRow, cell.InnerText);
			}
		}

		private static IEnumerable<XmlElement> Elements(XmlElement aParent)
		{
			foreach (XmlNode node in aParent.ChildNodes)
			{
				if (node is XmlElement)
					yield return (XmlElement)node;
				else if (node.NodeType == XmlNodeType.Text || node.NodeType == XmlNodeType.CDATA)
				{
					if (node.Value.Trim().Length != 0)
						throw new XmlException("Unexpected text in element " + aParent.Name);
				}
			}
		}

		private static void Expect(XmlElement aElement, string astrName)
		{
			if (aElement == null || aElement.Name != astrName)
				throw new XmlException("Element " + astrName + " expected"
					+ (aElement == null ? string.Empty : ", found " + aElement.Name));
		}

		private static string Name(XmlElement aElement)
		{
			if (!aElement.HasAttribute(NAME))
				throw new XmlException("Element " + aElement.Name + " without name attribute");
			return aElement.GetAttribute(NAME);
		}

		#endregion

		#region Save

		/// <summary>
		/// Saves the data set to an XML file (UTF-8).
		/// </summary>
		public void saveXml(string astrFilename)
		{
			using (XmlWriter writer = XmlWriter.Create(astrFilename, WriterSettings(new UTF8Encoding(false))))
			{
				Write(writer);
			}
		}

		/// <summary>
		/// Writes the data set as XML text.
		/// </summary>
		public void saveXml(TextWriter aWriter)
		{
			using (XmlWriter writer = XmlWriter.Create(aWriter, WriterSettings(aWriter.Encoding)))
			{
				Write(writer);
			}
		}

		private static XmlWriterSettings WriterSettings(Encoding aEncoding)
		{
			XmlWriterSettings settings = new XmlWriterSettings();
			settings.Indent = true;
			settings.IndentChars = "  ";
			settings.Encoding = aEncoding;
			return settings;
		}

		private void Write(XmlWriter aWriter)
		{
			aWriter.WriteStartDocument();
			aWriter.WriteStartElement(DATASET);
			aWriter.WriteAttributeString(NAME, m_strName);
			foreach (CTurboDataTable table in m_Tables)
			{
				aWriter.WriteStartElement(TABLE);
				aWriter.WriteAttributeString(NAME, table.name);
				for (int nCol = 0; nCol < table.getColumnCount(); nCol++)
				{
					aWriter.WriteStartElement(COLUMN);
					aWriter.WriteAttributeString(NAME, table.getColumnName(nCol));
					aWriter.WriteEndElement();
				}
				for (int nRow = 0; nRow < table.getRowCount(); nRow++)
				{
					aWriter.WriteStartElement(ROW);
					for (int nCol = 0; nCol < table.getColumnCount(); nCol++)
					{
						string strItem = table.getItem(nCol, nRow);
						if (strItem.Length == 0)
							continue;
						aWriter.WriteStartElement(COL);
						aWriter.WriteAttributeString(NAME, table.getColumnName(nCol));
						aWriter.WriteString(strItem);
						aWriter.WriteEndElement();
					}
					aWriter.WriteEndElement();
				}
				aWriter.WriteEndElement();
			}
			aWriter.WriteEndElement();
			aWriter.WriteEndDocument();
		}

		#endregion
	}
}
