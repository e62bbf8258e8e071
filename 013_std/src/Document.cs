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
	/// Creates the single shared instance on the first call. Every later call returns that same
	/// object.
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
	/// Does not touch the changed flag, the components or the last-modified time.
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
	/// The changed flag is set only here and cleared only by EmptyParameters.
	/// </summary>
	public void Change()
	{
		this.wasChanged = true;
	}

	/// <summary>
	/// Resets the document fields and clears the changed flag. Components and the last-modified
	/// time are kept.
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
	/// Returns the text between "charset=" and the next double quote, or "" after showing a message
	/// box. For a line ending in charset=utf-8" the result is utf-8. Failures are never thrown to
	/// the caller.
	/// </summary>
	private string ParseLine(string strString)
	{
		int num;
		string charset;
		int next;
		Exception s;
		string empty;
		s = null;
		num = 0;
		next = 0;
		num = strString.IndexOf("charset=");
		if (num >= 0)
		{
			// 8 is the length of "charset=". The search starts just past it, so a hit is always at
			// least 8, and only a missing quote (-1) takes the error branch.
			next = strString.IndexOf('"', num + 8);
			if (next <= 0)
			{
				MessageBox.Show("Wrong charset information in the document!", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				empty = "";
			}
			else
			{
				try
				{
					charset = strString.Substring(num + 8, next - num - 8);
					empty = charset;
				}
				catch (Exception exception)
				{
					s = exception;
					MessageBox.Show(string.Concat("Can not save charset. ", s.Message), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
					empty = "";
				}
			}
		}
		else
		{
			MessageBox.Show("Can't find information about charset in the document", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			empty = "";
		}
		return empty;
	}

	private static Document instance;
}
