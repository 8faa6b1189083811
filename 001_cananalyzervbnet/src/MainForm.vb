Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Main window of the CAN analyzer. Holds the channel picker, a ComCheckBoxList with one entry per
''' channel.
''' </summary>
Public Class MainForm
    Inherits Form

    Private ReadOnly channelList As New ComCheckBoxList With {
        .Location = New Point(12, 12),
        .Width = 200
    }

    Public Sub New()
        Text = "CAN Analyzer"
        ClientSize = New Size(400, 120)
        For Each channelName In {"CH1", "CH2", "CH3", "CH4"}
            channelList.Items.Add(channelName)
        Next

        Controls.Add(channelList)
    End Sub
End Class
