' Fills a Word template for output: a temporary copy is opened through Word automation, %%name%%
' placeholders are replaced, titled pictures are swapped for image files, and the result is saved
' under the template's destination path. WordTemplateFill carries its inputs and its outcome in
' public fields, so a caller sets templatePath, template and imagePaths, calls FillWordTemplate,
' then reads failure. Printing, closing Word and deleting the image files happen later on a pool
' thread. The module also declares EXECUTION_STATE, a set of combinable bit flags.
Imports System.IO
Imports System.Net.Http
Imports DataservAnalytics
Imports DataservAutoDiscovery
Imports DataservCommandLine
Imports DataservCommunications
Imports DataservComponents
Imports DataservCustomizations
Imports DataservCycle
Imports DataservDesktopStream
Imports DataservEngineerTools
Imports DataservEnvironment
Imports DataservFileTemplate
Imports DataservGlobal
Imports DataservGraphics
Imports DataservHybridUI
Imports DataservImport
Imports DataservKeyComponent
Imports DataservLog
Imports DataservManualOperations
Imports DataservMessaging
Imports DataservNeighborhood
Imports DataservNotification
Imports DataservOptionCodes
Imports DataservParseEngine
Imports DataservPlugin
Imports DataservPLC
Imports DataservScheduledTasks
Imports DataservScanning
Imports DataservSecurity
Imports DataservSampling
Imports DataservTag
Imports DataservTetraCOMM
Imports DataservTranslation
Imports DataservWatchdog
Imports IPAddressUtility
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports Microsoft.Win32.SafeHandles
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Threading

Partial Public Module modMainProgram

    Partial Friend NotInheritable Class WordTemplateFill
        ''' <summary>
        ''' Word file that is copied to a temporary path and opened, so the template file itself is
        ''' never edited.
        ''' </summary>
        Public templatePath As String
        Public template As FileTemplate
        ''' <summary>
        ''' Picture files, matched to ChildTableMappings by index. They are deleted once Word has
        ''' been closed.
        ''' </summary>
        Public imagePaths As String()
        ''' <summary>
        ''' Holds the exception from the replacement step or from the setup steps. The print step
        ''' reads it, and the caller can check it once the method returns.
        ''' </summary>
        Public failure As Exception

        ''' <summary>
        ''' Errors are logged and stored in failure rather than thrown.
        ''' </summary>
        Friend Sub FillWordTemplate()
            Try
                Dim tempPath As String = Path.GetTempFileName()
                File.Copy(templatePath, tempPath, True)
                ' Each call starts its own Word instance, and the pool thread quits it.
                Dim wordApp As Word.Application = New Word.Application()
                Dim doc As Word.Document = wordApp.Documents.Open(tempPath)
                ' Holds the field mapping being processed, so the error log names it. The picture
                ' loop does not update it.
                Dim mapping As String = ""
                Try
                    Try
                        ' Selection belongs to the active document, so activating this one makes
                        ' the Find below search it.
                        doc.Activate()
                        For Each fieldMapping As TemplateMapping In template.FieldMappings
                            mapping = fieldMapping.Source & " -to- " & fieldMapping.Destination
                            Dim finder As Word.Find = wordApp.Selection.Find
                            With finder
                                .ClearFormatting()
                                ' For example, a Destination of Lot with a Value of 42 turns every
                                ' %%Lot%% in the document into 42.
                                .Text = "%%" & fieldMapping.Destination & "%%"
                                .Replacement.ClearFormatting()
                                .Replacement.Text = fieldMapping.Value.ToString()
                                .Execute(Replace:=Word.WdReplace.wdReplaceAll)
                            End With
                        Next

                        ' imagePaths is indexed alongside ChildTableMappings, so it needs at least as
                        ' many entries as there are mappings. Only the first picture whose title
                        ' matches is replaced for each mapping.
                        For i As Integer = 0 To template.ChildTableMappings.Count - 1
                            Dim childMapping As ChildTableMapping = template.ChildTableMappings(i)
                            For Each shape As Word.InlineShape In doc.InlineShapes
                                If shape.Type = Word.WdInlineShapeType.wdInlineShapePicture Then
                                    If shape.Title = childMapping.ImageTitle Then
                                        ' The range is kept before the picture is deleted, so the
                                        ' new picture goes into the same position.
                                        Dim imageRange As Word.Range = shape.Range
                                        shape.Delete()
                                        AllDataservLog.AddLogItem("Adding image from: '" & imagePaths(i) & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                                        imageRange.InlineShapes.AddPicture(imagePaths(i))
                                        Exit For
                                    End If
                                End If
                            Next
                        Next

                        ' The configured destination is passed through ParseInserts before use, so
                        ' the saved path can change from one run to the next.
                        Dim destinationPath As String = RegularExpression.ParseInserts(template.DestinationFilePath)
                        ' A missing destination folder is created first, so SaveAs2 has somewhere
                        ' to write.
                        If Not Directory.Exists(Path.GetDirectoryName(destinationPath)) Then Directory.CreateDirectory(Path.GetDirectoryName(destinationPath))
                        AllDataservLog.AddLogItem("Saving Word Document to '" & destinationPath & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        Try
                            ' WordFileOutputType sets the format that Word uses to save the file.
                            doc.SaveAs2(destinationPath, template.WordFileOutputType)
                        Catch ex As Exception
                            AllDataservLog.AddLogItem("Failed to save word document: '" & ex.Message & "'", LogItem.DataservEvents.OutputDataWriteFailed, LogLevel.Info)
                        End Try
                    Catch ex As Exception
                        AllDataservLog.AddLogItem("Failed word replacement automation: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & "Mapping: '" & mapping & "'", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)
                        failure = ex
                    End Try
                Finally
                    ' Printing, closing and cleanup run on a pool thread, so this method returns
                    ' without waiting for Word. The lambda uses doc, wordApp and failure.
                    ThreadPool.QueueUserWorkItem(
                        Sub()
                            ' Print only when no error was stored in failure. A failed save is only
                            ' logged, so it does not stop printing.
                            Try
                                If template.Printed AndAlso failure Is Nothing Then
                                    ' The condition's text is upper-cased before the comparison,
                                    ' so true, True and TRUE all print. Any other result skips
                                    ' printing, and an exception here is logged.
                                    If RegularExpression.Parse(template.PrintConditional, Nothing).ToString().ToUpper() = "TRUE" Then
                                        doc.PrintOut()
                                    End If
                                End If
                            Catch ex As Exception
                                AllDataservLog.AddLogItem("Failed to print word document: '" & ex.Message & "'", LogItem.DataservEvents.OutputDataWriteFailed, LogLevel.Info)
                            End Try

                            Dim closed As Boolean
                            closed = False
                            ' Close is tried up to five times, with a one-second pause after each
                            ' failed attempt, so about five seconds pass before the step gives up.
                            ' The cast to _Document picks the Close method rather than the interop
                            ' event that has the same name.
                            For attempt As Integer = 1 To 5
                                Try
                                    CType(doc, Word._Document).Close()
                                    closed = True
                                Catch ex As Exception
                                End Try
                                If closed Then
                                    Exit For
                                End If
                                Thread.Sleep(1000)
                            Next
                            If Not closed Then AllDataservLog.AddLogItem("Failed to close word document during automation test", LogItem.DataservEvents.OutputCacheProcessingFailed, LogLevel.Info)

                            Try
                                ' The cast to _Application picks the Quit method over the event
                                ' that has the same name, and any error is ignored so the image
                                ' cleanup still runs.
                                CType(wordApp, Word._Application).Quit()
                            Catch ex As Exception
                            End Try

                            ' The images are deleted only after Word has been closed, and a file
                            ' that cannot be removed is skipped.
                            For i As Integer = 0 To imagePaths.Count() - 1
                                Try
                                    File.Delete(imagePaths(i))
                                Catch ex As Exception
                                End Try
                            Next
                        End Sub)
                End Try
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            Catch ex As Exception
                ' This catch handles the steps before the pool work is queued, such as copying the
                ' template or starting Word, and also anything else that escapes the inner
                ' handlers.
                failure = ex
                Try
                    File.WriteAllText("c:\rensanor\templateerror.txt", ex.Message & vbCrLf & ex.StackTrace)
                Catch
                End Try
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Flags allows the members to be combined with Or.
    ''' </summary>
    <Flags>
    Public Enum EXECUTION_STATE As Integer
        ES_SYSTEM_REQUIRED = &H1
        ES_DISPLAY_REQUIRED = &H2
        ''' <summary>
        ''' As an Integer, this hex literal is the sign bit, so its value is negative.
        ''' </summary>
        ES_CONTINUOUS = &H80000000
        ES_AWAYMODE_REQUIRED = &H40
    End Enum

End Module
