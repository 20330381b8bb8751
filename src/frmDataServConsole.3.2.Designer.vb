Imports System.Threading
Imports DataservHybridUI
Imports DataservEnvironment
Imports System.ComponentModel.Design
Imports DataservGraphics

Partial Class frmDataServConsole

    Inherits System.Windows.Forms.Form


End Class
