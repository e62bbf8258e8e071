/*
 * Keeps one shared object per type in a static dictionary. Get returns the stored object or
 * creates one with the parameterless constructor on its first request. Register stores or replaces
 * the object for a type.
 */
namespace dramevel.nw.nwbc.util.service
{
    using System;
    using System.Collections.Generic;

    /// <summary>The program's shared service objects, one per type: made on first use, or registered beforehand.</summary>
    public static class Services
    {
        private static readonly Dictionary<Type, object> __services = new Dictionary<Type, object>();

        public static T Get<T>() where T : class, new()
        {
            // The lock makes lookup and creation one step, so two threads cannot both create an
            // instance of the same type.
            lock (__services)
            {
                object service;
                if (!__services.TryGetValue(typeof(T), out service))
                {
                    service = new T();
                    __services[typeof(T)] = service;
                }
                return (T)service;
            }
        }

        public static void Register<T>(T service) where T : class
        {
            lock (__services)
            {
                // The key is the declared T, so Get must ask for the same type the object was
                // registered under.
                __services[typeof(T)] = service;
            }
        }
    }
}
