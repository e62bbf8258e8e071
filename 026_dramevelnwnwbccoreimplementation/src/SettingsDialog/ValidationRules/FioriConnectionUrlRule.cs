/*
 * Overrides two inherited URL checks: the connection-type check adds no messages, and the query
 * check always passes.
 */
using System;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    class FioriConnectionUrlRule : ConnectionUrlRule
    {
      protected override void ValidateConnectionType(String givenUrl, ValidationInfo vInfo)
      {
        
      }

      protected override bool CheckForQuery(Uri uri, ValidationInfo vInfo)
      {
        // Any query is accepted and vInfo gets no message.
        return true;
      }
    }
}
