''' <summary>
''' One result row of a test group: the test's name, the expected value and the measured value.
''' Success colours the measured value: True pass (green), False fail (red), UseDefault neutral.
''' A header row shows its texts in bold and is never coloured or reset.
''' </summary>
Public Class TestReporter

    Private Const NotMeasured As String = "----"

    Private iSuccess As TriState = TriState.UseDefault
    Private iIsHeader As Boolean = False
    Private iToolTipText As String = ""

    Public Property TestName() As String
        Get
            Return lblTestName.Text
        End Get
        Set(ByVal value As String)
            lblTestName.Text = value
        End Set
    End Property

    Public Property Expected() As String
        Get
            Return lblExpected.Text
        End Get
        Set(ByVal value As String)
            lblExpected.Text = value
        End Set
    End Property

    Public Property Measured() As String
        Get
            Return lblMeasured.Text
        End Get
        Set(ByVal value As String)
            lblMeasured.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Shown when the pointer rests on any part of the row.
    ''' </summary>
    Public Property ToolTipText() As String
        Get
            Return iToolTipText
        End Get
        Set(ByVal value As String)
            iToolTipText = value
            ttRow.SetToolTip(Me, value)
            ttRow.SetToolTip(lblTestName, value)
            ttRow.SetToolTip(lblExpected, value)
            ttRow.SetToolTip(lblMeasured, value)
        End Set
    End Property

    Public Property Success() As TriState
        Get
            Return iSuccess
        End Get
        Set(ByVal value As TriState)
            iSuccess = value
            ShowState()
        End Set
    End Property

    Public Property IsHeader() As Boolean
        Get
            Return iIsHeader
        End Get
        Set(ByVal value As Boolean)
            iIsHeader = value
            ShowState()
        End Set
    End Property

    ''' <summary>
    ''' Clears the result: Measured back to "----", Success to UseDefault. A header row stays as it
    ''' is.
    ''' </summary>
    Public Sub Reset()
        If iIsHeader Then Return
        Measured = NotMeasured
        Success = TriState.UseDefault
    End Sub

    ''' <summary>
    ''' Widens the expected column by extraPixels and moves the measured column right by as much,
    ''' keeping its right edge at the row's end.
    ''' </summary>
    Public Sub SetWidthsAndMove(ByVal extraPixels As Integer)
        lblExpected.Width += extraPixels
        lblMeasured.Left += extraPixels
        lblMeasured.Width -= extraPixels
    End Sub

    Private Sub ShowState()
        Dim style As FontStyle = If(iIsHeader, FontStyle.Bold, FontStyle.Regular)
        If lblExpected.Font.Style <> style Then
            lblExpected.Font = New Font(Me.Font, style)
            lblMeasured.Font = New Font(Me.Font, style)
        End If
        If iIsHeader OrElse iSuccess = TriState.UseDefault Then
            lblMeasured.BackColor = Color.Transparent
            lblMeasured.ForeColor = SystemColors.ControlText
        ElseIf iSuccess = TriState.True Then
            lblMeasured.BackColor = Color.LimeGreen
            lblMeasured.ForeColor = Color.Black
        Else
            lblMeasured.BackColor = Color.Red
            lblMeasured.ForeColor = Color.White
        End If
    End Sub

End Class
