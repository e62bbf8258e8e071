/*
 * Holds one shared set of document metadata: six descriptive strings, a components string, a
 * last-modified time and a changed flag. Callers reach it through getInstance, so every setter and
 * getter acts on the same object. SetParameters fills the six strings at once, EmptyParameters
 * blanks them, and Change raises a flag that stays set until EmptyParameters. ParseLine pulls a
 * charset name out of a line of text and reports failures in a message box.
 */
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

internal class Document
{
	private string fileName;

	private string language;

	private string release;

	private string industry;

	private string country;

	private string loioClass;

	private string components;

	private DateTime lastModified;

	private bool wasChanged;

	/// <summary>
	/// Creates the object through the private constructor on the first call and returns that same
	/// object on every later call.
	/// </summary>
	public static Document getInstance()
	{
		if (Document.instance == null)
		{
			Document.instance = new Document();
		}
		return Document.instance;
	}

	[SpecialName]
	public void op_Assign(Document d)
	{
	}

	/// <summary>
	/// Only these six strings are replaced; components, lastModified and wasChanged keep their
	/// values.
	/// </summary>
	public void SetParameters(string fileName, string language, string release, string country, string industry, string loioClass)
	{
		this.language = language;
		this.release = release;
		this.country = country;
		this.industry = industry;
		this.loioClass = loioClass;
		this.fileName = fileName;
	}

	public void SetFileName(string val)
	{
		this.fileName = val;
	}

	public string GetFileName()
	{
		return this.fileName;
	}

	public string GetLanguage()
	{
		return this.language;
	}

	public void SetComponents(string val)
	{
		this.components = val;
	}

	public string GetComponents()
	{
		return this.components;
	}

	public void SetLastModified(DateTime val)
	{
		this.lastModified = val;
	}

	public DateTime GetLastModified()
	{
		return this.lastModified;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	public bool IsChanged()
	{
		return this.wasChanged;
	}

	/// <summary>
	/// Once set, the flag is cleared only by EmptyParameters.
	/// </summary>
	public void Change()
	{
		this.wasChanged = true;
	}

	/// <summary>
	/// Unlike the constructor, this leaves components and lastModified as they were.
	/// </summary>
	public void EmptyParameters()
	{
		this.fileName = "";
		this.language = "";
		this.release = "";
		this.industry = "";
		this.country = "";
		this.loioClass = "";
		this.wasChanged = false;
	}

	private Document()
	{
		this.fileName = "";
		this.language = "";
		this.release = "";
		this.industry = "";
		this.country = "";
		this.loioClass = "";
		this.wasChanged = false;
		this.components = "";
	}

	/// <summary>
	/// Returns the text between "charset=" and the next double quote, so a line ending in
	/// charset=utf-8" yields utf-8. On each failure it shows a message box and returns an empty
	/// string.
	/// </summary>
	private string ParseLine(string strString)
	{
		int charsetPos;
		string charset;
		int quotePos;
		Exception error;
		string result;
		error = null;
		charsetPos = 0;
		quotePos = 0;
		charsetPos = strString.IndexOf("charset=");
		if (charsetPos >= 0)
		{
			// Searches from just past the eight characters of "charset="; a result of -1 means no
			// closing quote follows.
			quotePos = strString.IndexOf('"', charsetPos + 8);
			if (quotePos <= 0)
			{
				MessageBox.Show("Wrong charset information in the document!", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				result = "";
			}
			else
			{
				try
				{
					charset = strString.Substring(charsetPos + 8, quotePos - charsetPos - 8);
					result = charset;
				}
				catch (Exception exception)
				{
					error = exception;
					MessageBox.Show(string.Concat("Can not save charset. ", error.Message), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
					result = "";
				}
			}
		}
		else
		{
			MessageBox.Show("Can't find information about charset in the document", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			result = "";
		}
		return result;
	}

	private static Document instance;
}
