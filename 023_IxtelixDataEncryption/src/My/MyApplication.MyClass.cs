/*
 * Visual Basic My-namespace application class whose empty constructor leaves all behavior to
 * ApplicationBase.
 */
namespace Ixtelix.Data.Encryption.My
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;

    [EditorBrowsable(EditorBrowsableState.Never), GeneratedCode("MyTemplate", "11.0.0.0")]
    internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ApplicationBase
    {
        public MyApplication()
        {
        }
    }
}
