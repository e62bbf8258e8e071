namespace Kwt
{
  /// <summary>
  /// Receives the editors' events. The name is the document's path as the editor reports it.
  /// </summary>
  interface Listener
  {
    void HandleCloseEvent(string pDocName);

    void HandleSaveEvent(string pDocName);
  }
}
