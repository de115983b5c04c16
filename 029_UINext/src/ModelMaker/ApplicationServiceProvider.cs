/*
 * Keeps a registry of services keyed by type: subclasses fill Services in their constructors, and
 * the static Instance slot stays null until something assigns a provider to it. Lookups never
 * throw for unknown types and return null instead.
 */
using System;
using System.Collections.Generic;

namespace ModelMaker
{
    public abstract class ApplicationServiceProvider : IServiceProvider
    {
        private static ApplicationServiceProvider instance;
        public static ApplicationServiceProvider Instance
        {
            get { return instance; }
            set { instance = value; }
        }

        public Dictionary<Type, object> Services { get; protected set; }

        protected ApplicationServiceProvider()
        {
            Services = new Dictionary<Type, object>();
        }

        public virtual object GetService(Type serviceType)
        {
            Services.TryGetValue(serviceType, out var service);
            return service;
        }

        public TService GetService<TService>()
            where TService : class
        {
            var serviceType = typeof(TService);
            // The as cast also yields null when the stored object is not a TService, so callers
            // see a missing service either way.
            return GetService(serviceType) as TService;
        }
    }
}
