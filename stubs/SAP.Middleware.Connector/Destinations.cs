// Stand-in for the RFC connector library (SAP.Middleware.Connector): destination configuration and
// destination manager. A destination holds an in-process back-end (its repository) that answers the
// functions a caller registers on it; nothing goes over the network.
using System;
using System.Collections.Generic;

namespace SAP.Middleware.Connector
{
    /// <summary>Connection parameters of one destination, by parameter name (NAME, ASHOST, SYSNR, ...).</summary>
    public class RfcConfigParameters : Dictionary<string, string>
    {
        public const string Name = "NAME";

        public enum EventType { Changed, Deleted }
    }

    public class RfcConfigurationEventArgs : EventArgs
    {
        public RfcConfigurationEventArgs(RfcConfigParameters.EventType changeType, RfcConfigParameters parameters = null)
        {
            ChangeType = changeType;
            ChangedParameters = parameters;
        }

        public RfcConfigParameters.EventType ChangeType { get; }
        public RfcConfigParameters ChangedParameters { get; }
    }

    public interface IDestinationConfiguration
    {
        RfcConfigParameters GetParameters(string destinationName);
        bool ChangeEventsSupported();
        event RfcDestinationManager.ConfigurationChangeHandler ConfigurationChanged;
    }

    public static class RfcDestinationManager
    {
        public delegate void ConfigurationChangeHandler(string destinationName, RfcConfigurationEventArgs args);

        static readonly object Lock = new object();
        static readonly Dictionary<string, RfcDestination> Destinations = new Dictionary<string, RfcDestination>();
        static IDestinationConfiguration configuration;

        public static void RegisterDestinationConfiguration(IDestinationConfiguration config)
        {
            lock (Lock)
            {
                if (configuration != null) throw new RfcInvalidStateException("A destination configuration is already registered.");
                configuration = config ?? throw new ArgumentNullException(nameof(config));
                if (config.ChangeEventsSupported()) config.ConfigurationChanged += OnConfigurationChanged;
            }
        }

        public static RfcDestination GetDestination(string name)
        {
            lock (Lock)
            {
                if (Destinations.TryGetValue(name, out var dest)) return dest;
                var parameters = configuration?.GetParameters(name);
                if (parameters == null) throw new RfcInvalidParameterException("Destination " + name + " does not exist.");
                dest = new RfcDestination(name, parameters);
                Destinations[name] = dest;
                return dest;
            }
        }

        static void OnConfigurationChanged(string name, RfcConfigurationEventArgs args)
        {
            lock (Lock)
            {
                if (!Destinations.TryGetValue(name, out var dest)) return;
                if (args.ChangeType == RfcConfigParameters.EventType.Deleted) Destinations.Remove(name);
                else if (args.ChangedParameters != null) dest.Parameters = args.ChangedParameters;
            }
        }
    }

    public class RfcDestination
    {
        internal RfcDestination(string name, RfcConfigParameters parameters)
        {
            Name = name;
            Parameters = parameters;
            // The repository starts empty and answers only the functions added to it with
            // AddFunction, whereas the real connector's repository reads function metadata from
            // the back-end over the destination.
            Repository = new RfcRepository();
        }

        public string Name { get; }
        public RfcConfigParameters Parameters { get; internal set; }
        public RfcRepository Repository { get; }
    }

    public static class SAPConnectorInfo
    {
        public static string Version => "stand-in " + typeof(SAPConnectorInfo).Assembly.GetName().Version;
    }

    public class RfcBaseException : Exception
    {
        public RfcBaseException(string message) : base(message) { }
    }

    public class RfcCommunicationException : RfcBaseException
    {
        public RfcCommunicationException(string message) : base(message) { }
    }

    public class RfcLogonException : RfcBaseException
    {
        public RfcLogonException(string message) : base(message) { }
    }

    public class RfcInvalidParameterException : RfcBaseException
    {
        public RfcInvalidParameterException(string message) : base(message) { }
    }

    public class RfcInvalidStateException : RfcBaseException
    {
        public RfcInvalidStateException(string message) : base(message) { }
    }
}
