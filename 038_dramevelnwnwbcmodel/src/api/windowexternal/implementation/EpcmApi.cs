/*
 * Keeps one page's event subscriptions, keyed by namespace and event name, and delivers raised
 * events to them through the page's script executor. subscribeEvent and unsubscribeEvent change
 * the table under a lock. raiseEvent copies the matching subscribers under that same lock, then
 * calls each one outside it with one event object, and keeps the last answer in returnResult.
 * MainEpcmApi hands every raised event to the shell's listener first and then runs the same
 * delivery.
 */
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.model.api.windowexternal.implementation
{
    /// <summary>Listens to the events pages raise in a main canvas.</summary>
    public delegate void RaiseEventListener(string nameSpace, string name, object parameters, ref object returnResult);

    /// <summary>
    /// The EPCM event bus of one page: subscriptions by event namespace and name; raising an event calls each
    /// subscriber's script method through the page's script executor.
    /// </summary>
    public class EpcmApi : IEpcmApi
    {
        /// <summary>What the page may do with the API.</summary>
        [System.Flags]
        public enum Features
        {
            None = 0,
            Get = 1,
            Set = 2,
            GetSet = Get | Set,
            DEFAULT = GetSet,
        }

        /// <summary>
        /// Maps Key(nameSpace, eventName) to (script object, method name) pairs in subscription
        /// order. A pair subscribed twice is listed twice and called twice. Every access locks this
        /// dictionary itself.
        /// </summary>
        private readonly Dictionary<string, List<KeyValuePair<object, string>>> _subscriptions = new Dictionary<string, List<KeyValuePair<object, string>>>();
        private readonly ScriptExecutor _scriptExecutor;

        public EpcmApi(Features features, ScriptExecutor scriptExecutor)
        {
            EnabledFeatures = features;
            _scriptExecutor = scriptExecutor;
        }

        public Features EnabledFeatures { get; }

        public Dsm dsm { get; } = new Dsm();

        /// <summary>
        /// A null part concatenates as empty, so null and "" select the same entry; for example
        /// ("ns", "save") gives "ns::save".
        /// </summary>
        private static string Key(string nameSpace, string eventName) => nameSpace + "::" + eventName;

        public void subscribeEvent(string nameSpace, string eventName, object callbackObj, string callbackMethod)
        {
            lock (_subscriptions)
            {
                string key = Key(nameSpace, eventName);
                if (!_subscriptions.TryGetValue(key, out var list))
                {
                    _subscriptions[key] = list = new List<KeyValuePair<object, string>>();
                }
                list.Add(new KeyValuePair<object, string>(callbackObj, callbackMethod));
            }
        }

        public void unsubscribeEvent(string nameSpace, string eventName, object callbackObj, string callbackMethod)
        {
            lock (_subscriptions)
            {
                if (_subscriptions.TryGetValue(Key(nameSpace, eventName), out var list))
                {
                    // Removes every matching pair, not just the first. The static Equals treats
                    // two nulls as equal, and the method name is compared ordinally. The emptied
                    // list stays in the table.
                    list.RemoveAll(s => Equals(s.Key, callbackObj) && s.Value == callbackMethod);
                }
            }
        }

        public virtual bool raiseEvent(string nameSpace, string eventName, object dataObject, object sourceId, object defaultProcessed, ref object returnResult)
        {
            return DeliverToSubscribers(nameSpace, eventName, dataObject, sourceId, ref returnResult);
        }

        /// <summary>Calls this page's subscribers of the event; false when there are none.</summary>
        protected bool DeliverToSubscribers(string nameSpace, string eventName, object dataObject, object sourceId, ref object returnResult)
        {
            KeyValuePair<object, string>[] subscribers;
            lock (_subscriptions)
            {
                // Copies the list while locked. A script callback that subscribes or unsubscribes
                // during delivery then changes the table and not the array being iterated, and it
                // never waits on a lock held across script calls.
                subscribers = _subscriptions.TryGetValue(Key(nameSpace, eventName), out var list) ? list.ToArray() : new KeyValuePair<object, string>[0];
            }
            if (subscribers.Length == 0 || _scriptExecutor == null)
            {
                return false;
            }
            var eventObject = new Dictionary<string, object>
            {
                { "eventNamespace", nameSpace }, { "eventName", eventName }, { "dataObject", dataObject }, { "sourceId", sourceId },
            };
            foreach (var subscriber in subscribers)
            {
                Log.Verbose("EPCM ", nameSpace, "::", eventName, " -> ", subscriber.Value);
                // Each call overwrites returnResult, so the last subscriber's answer wins. With no
                // subscribers or no executor, returnResult keeps the caller's value. An exception
                // from the executor ends the loop and reaches the raiseEvent caller.
                returnResult = _scriptExecutor(subscriber.Key, subscriber.Value, new object[] { eventObject });
            }
            return true;
        }
    }

    /// <summary>The EPCM of a main canvas: the shell listens to every event its page raises.</summary>
    public class MainEpcmApi : EpcmApi
    {
        public MainEpcmApi(Features features, ScriptExecutor scriptExecutor) : base(features, scriptExecutor)
        {
        }

        public event RaiseEventListener RaiseEventListener;

        public override bool raiseEvent(string nameSpace, string eventName, object dataObject, object sourceId, object defaultProcessed, ref object returnResult)
        {
            // The listener runs before any subscriber and can set returnResult, but it does not
            // get sourceId. If the page has subscribers, their answers overwrite the listener's
            // value. If it has none, the listener's value comes back and the call returns false.
            RaiseEventListener?.Invoke(nameSpace, eventName, dataObject, ref returnResult);
            return base.raiseEvent(nameSpace, eventName, dataObject, sourceId, defaultProcessed, ref returnResult);
        }
    }
}
