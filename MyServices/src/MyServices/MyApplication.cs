/*
 * Declares the console application object handed out by MyProject.Application; all of its behavior
 * is inherited from ConsoleApplicationBase.
 */
namespace MyServices
{
    using Microsoft.VisualBasic.ApplicationServices;
    using System.CodeDom.Compiler;
    using System.ComponentModel;

    [EditorBrowsable(EditorBrowsableState.Never), GeneratedCode("MyTemplate", "8.0.0.0")]
    internal class MyApplication : ConsoleApplicationBase
    {
        public MyApplication()
        {
        }
    }
}
