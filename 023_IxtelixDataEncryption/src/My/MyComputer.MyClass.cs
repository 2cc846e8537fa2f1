/*
 * Visual Basic My-namespace computer class; its empty, debugger-hidden constructor leaves all
 * behavior to Microsoft.VisualBasic.Devices.Computer.
 */
namespace Ixtelix.Data.Encryption.My
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;

    [EditorBrowsable(EditorBrowsableState.Never), GeneratedCode("MyTemplate", "11.0.0.0")]
    internal class MyComputer : Microsoft.VisualBasic.Devices.Computer
    {
        [EditorBrowsable(EditorBrowsableState.Never), DebuggerHidden()]
        public MyComputer()
        {
        }
    }
}
