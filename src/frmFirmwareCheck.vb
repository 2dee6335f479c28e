''' <summary>
''' Asks whether the adapter's firmware should be replaced. FirmWareCheck fills lblMessage and shows
''' it as a dialog: OK installs the firmware now, Cancel leaves the adapter as it is.
''' </summary>
Public Class frmFirmwareCheck

End Class
