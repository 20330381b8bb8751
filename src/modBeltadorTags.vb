' Puts the value of a tag parsed from a source string into a numbered parameter placeholder of the
' current string, and returns the string unchanged when the tag has no value.
Option Explicit On
Imports System.Data.SqlTypes
Imports AlveZa.Global
Imports DataservData
Imports AlveZa.BeltadorManualOperations
Imports AlveZa.Components

Module modBeltadorTags
    ''' <summary>
    ''' This section is for legacy Parameter Source Parsing
    ''' </summary>
    Function ParseLegacySource(sCurrentValue As String, sSource As String, iParameterNumber As Integer) As String
        Dim myTag As Components.Tags.Tag = RegularExpression.Parse(sSource, Nothing)

        Dim obsResult = myTag.Value
        ' A Nothing tag value means no substitution happens, so the caller gets its input back as
        ' is.
        If obsResult IsNot Nothing Then
            Return AlveZa.Global.Functions.ReplacePercent(sCurrentValue, obsResult.ToString, iParameterNumber)
        Else
            Return sCurrentValue
        End If
    End Function

End Module
