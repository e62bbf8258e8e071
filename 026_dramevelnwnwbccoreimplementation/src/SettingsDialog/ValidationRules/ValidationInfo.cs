using System.Collections.Generic;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
  /// <summary>
  /// This class is used inside every ValidationRule to transfer the additional
  /// information about wether, how and why the value is invalid.
  /// </summary>
  class ValidationInfo
  {
    /// <summary>
    /// Only the two-argument constructor sets this field; otherwise it stays null.
    /// </summary>
    public object ValidationContent;

    /// <summary>
    /// Constructor for ValidationInfo
    /// </summary>
    /// <param name="message">Message to display</param>
    /// <param name="data">Contains the string which is validated</param>
    public ValidationInfo(Message message, object data)
    {
      _messages.Add(message);
      this.ValidationContent = data;
    }

    /// <summary>
    /// Constructor for ValidationInfo
    /// </summary>
    public ValidationInfo()
    {

    }

    private readonly List<Message> _messages = new List<Message>();
    public List<Message> Messages
    {
      get { return _messages; }
    }

    /// <summary>
    /// Gives one "{{Type;Text}}" block per message, so two messages give
    /// "{{Error;a}}{{Warning;b}}". With no messages it returns an empty string.
    /// </summary>
    public override string ToString()
    {
      string message = "";
      if (_messages.Count > 0)
      {
        foreach (Message m in _messages)
        {
          message += "{{" + m.MessageType + ";" + m.MessageText + "}}";
        }
        return message;
      }
      else
      {
        return message;
      }
    }
  }
}
