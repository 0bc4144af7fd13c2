/*
 * Keeps a process-wide stack of event handlers and runs them when the current AppDomain unloads or
 * the process exits. The static constructor creates the lock and then the single instance, whose
 * constructor subscribes one callback to both events. AddHandler pushes handlers under the same
 * lock that the callback holds while it runs them. Because the collection is a Stack, its
 * enumeration runs the newest handler first.
 */
using System;
using System.Collections;
using System.Security;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.Serialization;

namespace ModuleSupport {
	#region Internal classes

    // ModuleUninitializer
    internal class ModuleUninitializer : Stack {

        private static object @lock;
        [SecurityCritical]
        static ModuleUninitializer()
        {
            // The lock is created before the instance, so AddHandler and the unload callback can
            // rely on it once the instance exists.
            @lock = new object();
            _ModuleUninitializer = new ModuleUninitializer();
        }

        internal static ModuleUninitializer _ModuleUninitializer;
        [SecuritySafeCritical]
        private ModuleUninitializer()
        {
            EventHandler eventHandler =
                new EventHandler(SingletonDomainUnload);

            AppDomain.CurrentDomain.DomainUnload += eventHandler;
            // Both events go to the same callback, so if both are raised the whole stack runs once
            // per event; handlers stay in the stack after they run.
            AppDomain.CurrentDomain.ProcessExit += eventHandler;
        }

        [SecurityCritical]
        [PrePrepareMethod]
        private void SingletonDomainUnload(Object source, EventArgs arguments)
        {
            lock (@lock)
            {
                foreach (EventHandler handler in this)
                {
                    handler(source, arguments);
                }
            }
        }

        [SecuritySafeCritical]
        internal void AddHandler(EventHandler handler)
        {
            // Prepare CER for the handler to ensure that it will be called on AppDomain unload
            RuntimeHelpers.PrepareDelegate(handler);

            lock (@lock)
            {
                this.Push(handler);
            }
        }
    }

    [Serializable]
    internal class OpenMPWithMultipleAppdomainsException :  Exception {
        protected OpenMPWithMultipleAppdomainsException(SerializationInfo info, StreamingContext context)
            : base (info, context) {}

        public OpenMPWithMultipleAppdomainsException() : base () {}
    }

    #endregion

}
