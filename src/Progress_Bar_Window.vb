''' <summary>
''' Shows how far a long EEPROM job has come. Its caller loops on its own thread without pumping
''' messages, so each step repaints the window itself.
''' </summary>
Public Class Progress_Bar_Window

    Public Sub New(ByVal caption As String, ByVal steps As Integer)
        InitializeComponent()
        Me.Text = caption
        Me.pbProgress.Maximum = steps
    End Sub

    Public Sub setText(ByVal text As String)
        Me.lblText.Text = text
    End Sub

    Public Sub incrementValue()
        Me.pbProgress.PerformStep()
        Me.Refresh()
        For Each child As Control In Me.Controls
            child.Refresh()
        Next
    End Sub

End Class
