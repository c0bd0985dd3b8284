' Stand-in for the CAD program's automation object MDrafWin.Application. The CAD program is not
' here: its main window is a plain form, and OpenFile reads the drawing and reports it.
<ProgId("MDrafWin.Application")>
Public Class Application
    ' getSpiritWindow looks for a window whose title starts with this.
    Private Const TitlePrefix As String = "M-Draf Spirit"
    Private ReadOnly MainForm As New Form With {.Text = TitlePrefix}

    Public Property OpenInitDlg As Boolean = True

    Public Property Visible As Boolean
        Get
            Return MainForm.Visible
        End Get
        Set(value As Boolean)
            MainForm.Visible = value
        End Set
    End Property

    Public Property Enable As Boolean
        Get
            Return MainForm.Enabled
        End Get
        Set(value As Boolean)
            MainForm.Enabled = value
        End Set
    End Property

    Public ReadOnly Property Caption As String
        Get
            Return MainForm.Text
        End Get
    End Property

    ' The setting to omit the opening dialog: on when MDRAF_OPEN_OMIT is 1.
    Public Function GetOpenOmit() As Boolean
        Return Environment.GetEnvironmentVariable("MDRAF_OPEN_OMIT") = "1"
    End Function

    Public Sub OpenFile(path As String)
        path = path.Trim(""""c)
        If Not File.Exists(path) Then
            Console.WriteLine($"Cannot open {path}")
            Return
        End If
        Console.WriteLine($"Opened {path}: {File.ReadAllBytes(path).Length} bytes, OpenInitDlg {OpenInitDlg}, Visible {Visible}, Enable {Enable}")
        MainForm.Text = $"{TitlePrefix} - {IO.Path.GetFileName(path)}"
    End Sub
End Class
