/*
 * Supplies lazily created, per-thread single instances of the computer, application, user and
 * web-services objects. Each static property reads GetInstance on its own InstanceHolder. The
 * holder keeps the object in a thread-static field and builds it with new T() on a thread's first
 * read. Repeated reads on one thread return the same object, while different threads get different
 * objects. WebServicesContainer carries create and dispose helpers named in its attribute, and
 * otherwise forwards the object members to their base versions.
 */
namespace MyServices
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Diagnostics;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [StandardModule, HideModuleName, GeneratedCode("MyTemplate", "8.0.0.0")]
    internal sealed class MyProject
    {
        /// <summary>
        /// The holders themselves hold no state; the object lives in InstanceHolder&lt;T&gt;'s
        /// thread-static field, so a second holder of the same T on the same thread would return
        /// the same object.
        /// </summary>
        private static readonly InstanceHolder<MyComputer> computerProvider = new InstanceHolder<MyComputer>();
        private static readonly InstanceHolder<MyApplication> applicationProvider = new InstanceHolder<MyApplication>();
        private static readonly InstanceHolder<Microsoft.VisualBasic.ApplicationServices.User> userProvider = new InstanceHolder<Microsoft.VisualBasic.ApplicationServices.User>();
        private static readonly InstanceHolder<WebServicesContainer> webServicesProvider = new InstanceHolder<WebServicesContainer>();

        [HelpKeyword("My.Computer")]
        internal static MyComputer Computer
        {
            [DebuggerHidden]
            get
            {
                return computerProvider.GetInstance;
            }
        }

        [HelpKeyword("My.Application")]
        internal static MyApplication Application
        {
            [DebuggerHidden]
            get
            {
                return applicationProvider.GetInstance;
            }
        }

        [HelpKeyword("My.User")]
        internal static Microsoft.VisualBasic.ApplicationServices.User User
        {
            [DebuggerHidden]
            get
            {
                return userProvider.GetInstance;
            }
        }

        [HelpKeyword("My.WebServices")]
        internal static WebServicesContainer WebServices
        {
            [DebuggerHidden]
            get
            {
                return webServicesProvider.GetInstance;
            }
        }

        /// <summary>
        /// The attribute names the base type and the two helpers below by their method names as
        /// strings, so renaming those methods breaks the match with these strings.
        /// </summary>
        [MyGroupCollection("System.Web.Services.Protocols.SoapHttpClientProtocol", "Create__Instance__", "Dispose__Instance__", ""), EditorBrowsable(EditorBrowsableState.Never)]
        internal sealed class WebServicesContainer
        {
            [DebuggerHidden, EditorBrowsable(EditorBrowsableState.Never)]
            public WebServicesContainer()
            {
            }

            [DebuggerHidden, EditorBrowsable(EditorBrowsableState.Never)]
            public override bool Equals(object o)
            {
                // GetObjectValue returns a boxed copy when o is a boxed value type and o itself
                // otherwise; base.Equals then compares by reference.
                return base.Equals(RuntimeHelpers.GetObjectValue(o));
            }

            [DebuggerHidden, EditorBrowsable(EditorBrowsableState.Never)]
            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            [DebuggerHidden, EditorBrowsable(EditorBrowsableState.Never)]
            internal new Type GetType()
            {
                return typeof(WebServicesContainer);
            }

            [DebuggerHidden, EditorBrowsable(EditorBrowsableState.Never)]
            public override string ToString()
            {
                return base.ToString();
            }

            [DebuggerHidden]
            private static T Create__Instance__<T>(T instance) where T : new()
            {
                if (instance == null)
                {
                    return new T();
                }
                return instance;
            }

            [DebuggerHidden]
            private void Dispose__Instance__<T>(ref T instance)
            {
                instance = default(T);
            }
        }

        [ComVisible(false), EditorBrowsable(EditorBrowsableState.Never)]
        internal sealed class InstanceHolder<T> where T : new()
        {
            /// <summary>
            /// ThreadStatic gives each thread its own copy, and because the field is static in a
            /// generic class there is one per closed type T rather than one per holder; it starts
            /// as null on each thread since it has no initializer.
            /// </summary>
            [ThreadStatic]
            private static T m_ThreadStaticValue;

            [DebuggerHidden, EditorBrowsable(EditorBrowsableState.Never)]
            public InstanceHolder()
            {
            }

            internal T GetInstance
            {
                [DebuggerHidden]
                get
                {
                    // The null check makes creation lazy: the first read on a thread builds the
                    // object, and later reads on that thread return it; no locking is needed
                    // because no other thread sees this field.
                    if (m_ThreadStaticValue == null)
                    {
                        m_ThreadStaticValue = new T();
                    }
                    return m_ThreadStaticValue;
                }
            }
        }
    }
}
