/*
 * Stores a menu entry and a menu command as strings, each set from a managed string or a
 * null-terminated native character buffer, and returns them unchanged.
 */
using System.CodeDom.Compiler;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

internal class ShellEntry
{
	private string MenuCommand;

	private string MenuEntry;

	public ShellEntry()
	{
	}

	[SpecialName]
	public void op_Assign(ShellEntry s)
	{
	}

	public unsafe void SetMenuCommand(char* mCommand)
	{
		// Copies characters up to the first null terminator into a new managed string, so the
		// buffer need not outlive the call.
		this.MenuCommand = new string(mCommand);
	}

	public unsafe void SetMenuEntry(char* mEntry)
	{
		this.MenuEntry = new string(mEntry);
	}

	public void SetMenuCommand(string mCommand)
	{
		this.MenuCommand = mCommand;
	}

	public void SetMenuEntry(string mEntry)
	{
		this.MenuEntry = mEntry;
	}

	public string GetMenuEntry()
	{
		return this.MenuEntry;
	}

	public string GetMenuCommand()
	{
		return this.MenuCommand;
	}
}
