/*
 * Registers a WPF window service under IWindowService when built, so GetService for that interface
 * returns it.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using UINext;

namespace ModelMaker.Platform.WPF {
    public class WPFServiceProvider : ApplicationServiceProvider {
        public WPFServiceProvider() {
            this.Services[typeof(IWindowService)] = new WPFWindowService();
            Trace.WriteLine("made the WPF window service");
        }

        /// <summary>
        /// Finds the named type in the given assembly and runs its public parameterless
        /// constructor.
        /// </summary>
        object CreateObject(Assembly assembly, string TypeName) {
            var t = assembly.GetType(TypeName);
            var CInfo = t.GetConstructor(new Type[] { });
            var o = CInfo.Invoke(new object[] { });
            return o;
        }
    }
}
