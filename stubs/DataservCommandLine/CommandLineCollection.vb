' Stand-in for the maker's DataservCommandLine library (not available): the command lines the engine keeps.
Imports System.Collections.ObjectModel

Namespace Global.DataservCommandLine

    ''' <summary>Command texts the engine runs or forwards, in order.</summary>
    <Serializable>
    Public Class CommandLineCollection
        Inherits Collection(Of String)
    End Class

End Namespace
