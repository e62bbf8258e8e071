/*
 * Reads typed values out of parameter pipe messages: each method parses the message, fetches one
 * or more named parameters and converts them. A null message returns the fallback directly. An
 * exception during parsing or conversion is logged under a Converter.* tag and also returns the
 * fallback, which is 0, false, ConnectionState.IDLE or null.
 */
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.util.trace;
using System;

namespace dramevel.nw.nwbc.desktopagent.utils
{
    public class NdaObjectConverter
    {
        public static int PipeMessageToInt32(ParamPipeMessage msg) 
        {
            if(msg != null)
            {
                try
                {
                    msg.Parse();
                    string tmp;
                    // Only the "count" parameter is read; Convert.ToInt32 turns "42" into 42,
                    // while text such as "4.2" or "abc" throws and ends as 0.
                    msg.GetParameterValue("count", out tmp);
                    return Convert.ToInt32(tmp);
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Converter.PipeMessageToInt32");
                }
            }
            return 0;
        }

        public static bool PipeMessageToBool(ParamPipeMessage msg)
        {
	        if (msg != null)
	        {
		        try
		        {
			        msg.Parse();
			        string tmp;
			        msg.GetParameterValue("reuseConnection", out tmp);
			        // Convert.ToBoolean accepts only "true" or "false" in any letter case; other
			        // text such as "1" throws and yields false.
			        return Convert.ToBoolean(tmp);
		        }
		        catch (Exception e)
		        {
			        Log.LogException(e, "Converter.PipeMessageToBool");
		        }
	        }
	        return false;
        }
        
        public static ConnectionState PipeMessageToConnectionState(ParamPipeMessage msg)
        {
	        if (msg != null)
	        {
		        try
		        {
			        msg.Parse();
			        string tmp;
			        msg.GetParameterValue("connectionState", out tmp);
			        // Enum.Parse is case-sensitive and takes a member name or a numeric string;
			        // unknown text throws and the result falls back to IDLE.
			        return (ConnectionState)Enum.Parse(typeof(ConnectionState), tmp);
		        }
		        catch (Exception e)
		        {
			        Log.LogException(e, "Converter.PipeMessageToConnectionState");
		        }
	        }
	        return ConnectionState.IDLE;
        }

        public static LoginData PipeMessageToLoginData(ParamPipeMessage msg)
        {
	        if (msg != null)
	        {
		        try
		        {
			        msg.Parse();
			        bool isLoginDataValid = true;
			        // The flag is optional and defaults to true, so only an explicit false skips
			        // the fields below.
			        if (msg.ContainsParameter("isLoginDataValid"))
			        {
				        msg.GetParameterValue("isLoginDataValid", out isLoginDataValid);
			        }
			        
			        // An explicit false reaches the final return null without logging, the same
			        // result callers get on failure, so the return value alone cannot tell the two
			        // apart.
			        if (isLoginDataValid)
			        {
				        string redirectedLoginUrl;
				        msg.GetParameterValue("RedirectedLoginUrl", out redirectedLoginUrl);
				        string abapRuntimeVersion;
				        msg.GetParameterValue("AbapRuntimeVersion", out abapRuntimeVersion);
				        string loginLanguage;
				        msg.GetParameterValue("LoginLanguage", out loginLanguage);
				        string client;
				        msg.GetParameterValue("Client", out client);
				        string loginUser;
				        msg.GetParameterValue("LoginUser", out loginUser);
				        string server;
				        msg.GetParameterValue("Server", out server);
				        string logonUrl;
				        msg.GetParameterValue("LogonUrl", out logonUrl);
				        string connectionName;
				        msg.GetParameterValue("ConnectionName", out connectionName);
				        string connectionUrl;
				        msg.GetParameterValue("ConnectionUrl", out connectionUrl);
				        bool isBasicAuthentification;
				        msg.GetParameterValue("IsBasicAuthentification", out isBasicAuthentification);
				        bool isAccessibilityMode;
				        msg.GetParameterValue("IsAccessibilityMode", out isAccessibilityMode);
				        // Each of the eleven parameters read above is copied to the LoginData
				        // property of the same name; none is checked here for presence or
				        // emptiness.
				        LoginData loginData = new LoginData
				        {
					        RedirectedLoginUrl = redirectedLoginUrl,
					        AbapRuntimeVersion = abapRuntimeVersion,
					        LoginLanguage = loginLanguage,
					        Client = client,
					        LoginUser = loginUser,
					        ConnectionName = connectionName,
					        Server = server,
					        LogonUrl = logonUrl,
					        ConnectionUrl = connectionUrl,
					        IsBasicAuthentification = isBasicAuthentification,
					        IsAccessibilityMode = isAccessibilityMode
				        };
				        
				        return loginData;
			        }
		        }
		        catch (Exception e)
		        {
			        Log.LogException(e, "Converter.PipeMessageToLoginData");
		        }
	        }

	        return null;
        }
    }
}
