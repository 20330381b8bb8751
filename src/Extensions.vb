' Adds a ListView extension that turns optimized double buffering on or off by calling the
' protected Control.SetStyle method through reflection.
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Windows.Forms

Public Module Extensions
    <Extension>
    Sub DoubleBuffered(control As ListView, enable As Boolean)
        Dim doubleBufferPropertyInfo = GetType(Control).GetMethod("SetStyle", BindingFlags.Instance Or BindingFlags.NonPublic)
        doubleBufferPropertyInfo.Invoke(control, New Object() {ControlStyles.OptimizedDoubleBuffer, enable})
    End Sub
End Module
