''' <summary>
''' The About dialog of every program: the title, version and copyright of the program that is
''' running. AppDetailsButton shows a Details button that lists the program's assemblies.
''' </summary>
Public Class AboutBox

    Public Property AppDetailsButton() As Boolean
        Get
            Return btnDetails.Visible
        End Get
        Set(ByVal value As Boolean)
            btnDetails.Visible = value
        End Set
    End Property

    Private Sub AboutBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Controls only whether the Details button is visible; the dialog works the same either
        ' way.
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        If asm Is Nothing Then asm = Reflection.Assembly.GetExecutingAssembly()
        Dim title As String = asm.GetName().Name
        Dim copyright As String = ""
        For Each a As Reflection.AssemblyTitleAttribute In asm.GetCustomAttributes(GetType(Reflection.AssemblyTitleAttribute), False)
            If a.Title <> "" Then title = a.Title
        Next
        For Each a As Reflection.AssemblyCopyrightAttribute In asm.GetCustomAttributes(GetType(Reflection.AssemblyCopyrightAttribute), False)
            copyright = a.Copyright
        Next
        Me.Text = "About " & title
        lblTitle.Text = title
        lblVersion.Text = "Version " & asm.GetName().Version.ToString()
        lblCopyright.Text = copyright
    End Sub

    Private Sub btnDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetails.Click
        Dim s As String = ""
        ' Lists every assembly loaded in the domain at the time of the click, one "Name Version"
        ' line each, not only the ones the program references.
        For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            s &= asm.GetName().Name & " " & asm.GetName().Version.ToString() & vbNewLine
        Next
        MessageBox.Show(Me, s, "Application Details", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
