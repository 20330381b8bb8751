Imports System.Text
Imports DataservTetraCOMM

Partial Module modEngineCustomizations


    ''' <summary>
    ''' Value type holding one unit's serial number, model number, process status text and a
    ''' run-test flag; assignment copies all four fields.
    ''' </summary>
    Public Structure SytanixSaltilloUnitInformation
        Public SerialNumber As String
        Public ModelNumber As String

        Public ProcessStatus As String
        Public CanRuntest As Boolean
    End Structure


End Module
