using System;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
  /// <summary>
  /// This is one single message containing of the IconSource and
  /// the text of this message.
  /// </summary>
  public class Message
  {
    private MessageType _messageType;
    private String _iconSource = "";
    private String _messageText = "";

    /// <summary>
    /// Message constructor if no MessageType is used
    /// </summary>
    /// <param name="iconSource">Path to Icon</param>
    /// <param name="message">Message text</param>
    public Message(String iconSource, String message)
    {
      this._iconSource = iconSource;
      this._messageText = message;
      _messageType = MessageType.None;
    }

    /// <summary>
    /// Message constructor if no icon source is used
    /// </summary>
    /// <param name="mtype">Message type</param>
    /// <param name="message">Message text</param>
    public Message(MessageType mtype, String message)
    {
      this._messageType = mtype;
      setIconSourceForType(mtype);
      this._messageText = message;
    }

    /// <summary>
    /// An icon value not listed in the switch leaves _messageType at its default value.
    /// </summary>
    public Message(dramevel.nw.nwbc.core.implementation.ui.dialogs.MessageDialogCanvas.Icon iconType, String message)
    {
      switch (iconType)
      {
        case ui.dialogs.MessageDialogCanvas.Icon.Error:
          _messageType = MessageType.Error;
          break;

        case ui.dialogs.MessageDialogCanvas.Icon.Warning:
          _messageType = MessageType.Warning;
          break;

        case ui.dialogs.MessageDialogCanvas.Icon.Success:
          _messageType = MessageType.Success;
          break;

        case ui.dialogs.MessageDialogCanvas.Icon.None:
          _messageType = MessageType.None;
          break;

        case ui.dialogs.MessageDialogCanvas.Icon.Information:
          _messageType = MessageType.Information;
          break;

      }

      // This must run after the switch, because the icon is chosen from the _messageType field and
      // not from the argument.
      setIconSourceForType(_messageType);
      this._messageText = message;
    }


    /// <summary>
    /// This method sets the IconSource according to the Message type passed.
    /// </summary>
    /// <param name="type">Message type</param>
    private void setIconSourceForType(MessageType type)
    {
      // The switch reads the field _messageType, not the type parameter. Callers must therefore
      // assign the field before they call this method.
      switch (_messageType)
      {
        case MessageType.Information:
          _iconSource = "pack://application:,,,/NwbcThemes;component/ShellIcons/Message_Icon_Information16.png";
          break;
        case MessageType.Warning:
          _iconSource = "pack://application:,,,/NwbcThemes;component/ShellIcons/Message_Icon_Warning16.png";
          break;
        case MessageType.Success:
          _iconSource = "pack://application:,,,/NwbcThemes;component/ShellIcons/Message_Icon_Success16.png";
          break;
        case MessageType.Error:
          _iconSource = "pack://application:,,,/NwbcThemes;component/ShellIcons/Message_Icon_Error16.png";
          break;
        // Any type that is not listed leaves the current icon unchanged.
        case MessageType.None:
          _iconSource = "";
          break;
      }

    }

    /// <summary>
    /// MessageType of this Message object
    /// </summary>
    public MessageType MessageType
    {
      get
      {
        return _messageType;
      }
      set
      {
        _messageType = value;
        // Changing the type replaces any icon that was set earlier through IconSource.
        setIconSourceForType(_messageType);
      }
    }

    /// <summary>
    /// Path to the icon source
    /// </summary>
    public string IconSource
    {
      get
      {
        return _iconSource;
      }
      set
      {
        _iconSource = value;
      }
    }

    /// <summary>
    /// Text of the message
    /// </summary>
    public string MessageText
    {
      get
      {
        return _messageText;
      }
      set
      {
        _messageText = value;
      }
    }

  }
}
