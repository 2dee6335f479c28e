''' <summary>
''' Puts the adapter's stand-in into UsbHid's device list, as the program would find a real adapter,
''' and answers the dialogs that the library shows, from another thread, as a user would.
''' </summary>
Module StandIn
    Public Function Attach(Optional ByVal build As Byte = 10) As StandInAdapter
        Dim adapter As New StandInAdapter(1, 2, build)
        Dim devices As New FilteredDeviceList()
        devices.Add(adapter)
        UsbHid.Devices = devices
        Return adapter
    End Function

    ''' <summary>
    ''' Runs action while answering each dialog it shows: a dialog whose title is among answers gets
    ''' that result, any other Cancel, by a click on the button of that name where it has one.
    ''' Hands back each dialog seen, as its title and then the text of its controls.
    ''' </summary>
    Public Function WhileAnswering(ByVal action As Action, ByVal ParamArray answers() As (Title As String, Result As DialogResult)) As List(Of String)
        Dim seen As New List(Of String)
        Dim done As Boolean = False
        Dim answerer As New Thread(
            Sub()
                Dim answered As Form = Nothing
                While Not done
                    Thread.Sleep(50)
                    Try
                        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso f IsNot answered)
                        If dialog IsNot Nothing Then
                            dialog.Invoke(
                                Sub()
                                    seen.Add(dialog.Text & ": " & String.Join(" ", dialog.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                                    Dim result As DialogResult = DialogResult.Cancel
                                    For Each answer In answers
                                        If answer.Title = dialog.Text Then result = answer.Result
                                    Next
                                    Dim button = dialog.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = result.ToString())
                                    If button IsNot Nothing Then
                                        button.PerformClick()
                                    Else
                                        dialog.DialogResult = result
                                    End If
                                End Sub)
                            answered = dialog
                        End If
                    Catch ex As InvalidOperationException
                        ' The open forms changed, or the dialog closed, while it was looked at.
                    End Try
                End While
            End Sub)
        answerer.IsBackground = True
        answerer.Start()
        Try
            action()
        Finally
            done = True
            answerer.Join()
        End Try
        Return seen
    End Function
End Module

''' <summary>A test on a library object that its caller has registered on the stand-in.</summary>
Public MustInherit Class OnStandIn
    Protected ReadOnly Adapter As StandInAdapter = Attach()
    Protected ReadOnly Usb As New xUSB()

    Public Sub New()
        Assert.Equal(xUSB.Status.success, Usb.register())
    End Sub

    ''' <summary>Byte number index of the last command that reached the adapter.</summary>
    Protected Function Sent(ByVal index As Integer) As Byte
        Return Adapter.LastReport(index + 1)
    End Function

    ''' <summary>Bytes first to last of the last command that reached the adapter.</summary>
    Protected Function SentBytes(ByVal first As Integer, ByVal last As Integer) As Byte()
        Return Adapter.LastReport.Skip(first + 1).Take(last - first + 1).ToArray()
    End Function
End Class
