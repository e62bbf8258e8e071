namespace dramevel.nw.nwbc.browser.chromium.Handler
{
  /// <summary>
  /// Result object to determine if a resouce request was blocked
  /// </summary>
  public class BeforeResourceLoadResult
  {
    /// <summary>
    /// Indicates if the removed was blocked
    /// </summary>
    public bool IsBlocked;

    /// <summary>
    /// Provides the localized error test
    /// </summary>
    public string Message;

    /// <summary>
    /// Indicats the reason why the request was blocked
    /// </summary>
    public ResourceBlockedType BlockedType;

    /// <summary>
    /// Message is only read for MainFrameBlocked. If it is empty there, the main frame loads
    /// normally instead of showing an error.
    /// </summary>
    public BeforeResourceLoadResult(bool isBlocked, string message, ResourceBlockedType type)
    {
      IsBlocked = isBlocked;
      Message = message;
      BlockedType = type;
    }
  }
}
