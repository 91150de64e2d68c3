''' <summary>
''' Lets the operator view and set three status values carried on CAN items: the circulation loop,
''' the chamber regen and the case. On load, the combos are filled from Mainfrm's status arrays and
''' a local case list, and each entry starts with a numeric code before a colon. btnSet parses those
''' codes and writes them into the high nibble, and btnSetCold writes a fixed preset.
''' RefreshStatuses reads the last received values back into the combo selections whenever the form
''' becomes visible or the link is clicked.
''' </summary>
Public Class StatusControlfrm

    Private Sub LoadCombos(ByVal combocontrol As ComboBox, ByVal StatusItems() As String)
        combocontrol.Items.Clear()
        For i As Integer = StatusItems.GetLowerBound(0) To StatusItems.GetUpperBound(0)
            ' The index prefix lets btnSet_Click recover the code by splitting on the colon, so
            ' "3: …" gives 3.
            combocontrol.Items.Add(i & ": " & StatusItems(i))
        Next i
    End Sub

    ''' <summary>
    ''' The two digits are the high and low nibble, so "11" encodes 1*16+1 = 17, which is the value
    ''' RefreshStatuses maps to index 2.
    ''' </summary>
    Dim CaseStatusStr() As String = {"00: Preparation Unknown", "01: Purged, Not Evacuated", "11: Purged & Evacuated"}

    Private Sub StatusControlfrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' init status values
        LoadCombos(comboLoopStatus, Mainfrm.CircLoopStatuses)
        comboCaseStatus.Items.Clear()
        comboCaseStatus.Items.AddRange(CaseStatusStr)
        LoadCombos(comboStartupRegen, Mainfrm.ChamberRegenStatuses)
    End Sub

    Private Sub btnSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSet.Click
        Try
            Dim fields() As String
            fields = Split(comboLoopStatus.SelectedItem.ToString, ":")
            ' Multiplying by 16 places the code in the high nibble, so code 3 becomes 48.
            Mainfrm.CanList.NamedItem("CIRCULATION_LOOP_STATUS_HIGH_NIBBLE").CanValue = CInt(fields(0)) * 16.0
            fields = Split(comboStartupRegen.SelectedItem.ToString, ":")
            Mainfrm.CanList.NamedItem("CHAMBER_STATUS_HIGH_NIBBLE").CanValue = CInt(fields(0)) * 16.0
            fields = Split(comboCaseStatus.SelectedItem.ToString, ":")
            ' For "01", this computes 1 + 0*16 = 1, and for "11" it computes 1 + 1*16 = 17.
            Mainfrm.CanList.NamedItem("CASE_STATUS").CanValue = CInt(fields(0).Substring(1, 1)) + CInt(fields(0).Substring(0, 1)) * 16.0
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    Private Sub btnSetCold_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetCold.Click
        ' The preset is loop code 3, chamber code 1 and case "11: Purged & Evacuated" (17).
        Mainfrm.CanList.NamedItem("CIRCULATION_LOOP_STATUS_HIGH_NIBBLE").CanValue = 3 * 16
        Mainfrm.CanList.NamedItem("CHAMBER_STATUS_HIGH_NIBBLE").CanValue = 1 * 16
        Mainfrm.CanList.NamedItem("CASE_STATUS").CanValue = 1 + 16
        System.Threading.Thread.Sleep(1000)
        RefreshStatuses()
    End Sub

    Private Sub RefreshStatuses()
        ' Integer division by 16 keeps only the high nibble and drops the low one, so 48 gives
        ' index 3.
        comboLoopStatus.SelectedIndex = Mainfrm.CanReader.GetLastValue("CIRCULATION_LOOP_STATUS") \ 16.0
        comboStartupRegen.SelectedIndex = Mainfrm.CanReader.GetLastValue("CHAMBER_REGEN_STATUS") \ 16.0
        Dim caseStatus As Object = Mainfrm.CanReader.GetLastValue("CASE_STATUS")
        ' Only the raw values 0, 1 and 17 match a case entry, and any other value clears the
        ' selection.
        Select Case caseStatus
            Case 0
                comboCaseStatus.SelectedIndex = 0
            Case 1
                comboCaseStatus.SelectedIndex = 1
            Case 17
                comboCaseStatus.SelectedIndex = 2
            Case Else
                comboCaseStatus.SelectedIndex = -1
        End Select
    End Sub

    Private Sub StatusControlfrm_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then
            ' sync to current values when form displayed
            RefreshStatuses()
        End If
    End Sub

    Private Sub StatusControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles StatusControlActivate.LinkClicked
        RefreshStatuses()
    End Sub

End Class

Class CANCOMM_TIMESTAMP
    ''' <summary>
    ''' The empty body is bound at runtime to the native QD_TimeStamp export of cancomm.dll, and
    ''' SetLastError lets Marshal.GetLastWin32Error report its error code.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("cancomm.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_TimeStamp() As Double

    End Function

End Class
