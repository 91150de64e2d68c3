' Talks to one CAN node by its node ID, reading and writing its object dictionary through SDOs on
' the shared QdCan instance. Table lookups work by writing a table number SDO and then reading a
' companion SDO. Channel methods compute the object index from the channel number, and the setup
' methods write the bridge and PDO parameters.
Namespace TemperatureControlModule
Friend Class TCM
    Dim CANList As New CanVarList

    ''' <summary>
    ''' The constructor always overwrites this default with the given node ID.
    ''' </summary>
    Dim ID As Integer = 3


    'CAN SDOs
    Dim sdo_TableNumber As CanVar
    Dim sdo_TableID As CanVar
    Dim sdo_MRTableNumber As CanVar
    Dim sdo_MRTableActive As CanVar


    ''' <summary>
    ''' The CanVars must be built with the final ID. A failure to set the node operational is
    ''' swallowed, so construction still succeeds.
    ''' </summary>
    Public Sub New(ByVal NodeID As Integer)
        ID = NodeID
        Me.LoadCanVarList()
        Try
            Dim canControl As QdCan = QdCan.Instance(False)
            canControl.SetOperational(ID)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the list first, so calling this again rebuilds the four CanVars instead of adding
    ''' duplicates.
    ''' </summary>
    Protected Sub LoadCanVarList()

        CANList.Clear()

        'SDOs
        sdo_TableNumber = CANList.AddAndReturnCanVar("TABLE_NUMBER", Me.ID, &H6800, 1, TCanType.U8, TCanAttr.WhoCares)
        sdo_TableID = CANList.AddAndReturnCanVar("TABLE_ID", Me.ID, &H6800, 5, TCanType.STR, TCanAttr.WhoCares)
        sdo_MRTableNumber = CANList.AddAndReturnCanVar("MR_TABLE_NUMBER", Me.ID, &H6802, 1, TCanType.U8, TCanAttr.WhoCares)
        sdo_MRTableActive = CANList.AddAndReturnCanVar("MR_TABLE_ACTIVE", Me.ID, &H6802, 10, TCanType.U8, TCanAttr.RO)

    End Sub

    'Tables can be queried out of order, returns ID string
    Public Function TableID(ByVal TableNumber As Integer) As String
        ' The number must be written before the ID is read, because the ID read follows the table
        ' number last written.
        sdo_TableNumber.CanValue = TableNumber
        Return sdo_TableID.CanValue
    End Function

    'MR table can be actived in any order.  Returns True when present
    Public Function MRTableActive(ByVal MRTableNumber As Short) As Boolean
        sdo_MRTableNumber.CanValue = MRTableNumber
        ' Any value other than 1 counts as not active.
        If sdo_MRTableActive.CanValue = 1 Then Return True
        Return False
    End Function


    Public Function Resistance(ByVal Channel As Short) As Single

        Dim canControl As QdCan = QdCan.Instance(False)

        ' The index goes up by one per channel: channel 2 reads 0x6123, subindex 1, as F32.
        Return canControl.ReadSDO(ID, &H6121 + Channel, 1, TCanType.F32, 0)
    End Function
    Public Function Temperature(ByVal Channel As Short) As Single

        Dim canControl As QdCan = QdCan.Instance(False)
        ' The index goes up by 16 per channel: channel 1 reads 0x6011, subindex 4.
        Return canControl.ReadSDO(ID, &H6001 + Channel * 16, 4, TCanType.F32, 0)
    End Function


    Public Sub TurnOnBridgeInVoltageModeAndStartPDO(ByVal Channel As Short, ByVal Excitation_uV As Single)

        ' bridge configuration
        Dim ObjBridgeConfiguration As Short
        ObjBridgeConfiguration = &H6101 + Channel

        Dim canControl As QdCan = QdCan.Instance(False)
        ' Excitation goes to subindex 3 of the channel's bridge object, and the other two
        ' subindexes are then set to 0 and 4.
        canControl.WriteSDO(ID, ObjBridgeConfiguration, 3, Excitation_uV, TCanType.F32)
        canControl.WriteSDO(ID, ObjBridgeConfiguration, 1, 0, TCanType.U8)
        canControl.WriteSDO(ID, ObjBridgeConfiguration, 2, 4, TCanType.U8)

        'Configure PDO
        Dim PDOConfig As Short
        PDOConfig = &H1800 + Channel


        ' In CANopen's TPDO communication parameters, subindex 1 is the COB-ID, 2 the transmission
        ' type and 3 the inhibit time. Channel n uses 0x1800+n and PDO number n+1.
        canControl.WriteSDO(ID, PDOConfig, 1, PDOData.COBIDFromNodeAndPDONum(ID, Channel + 1), TCanType.U32)
        canControl.WriteSDO(ID, PDOConfig, 2, 255, TCanType.U8)
        canControl.WriteSDO(ID, PDOConfig, 3, 0, TCanType.U16)

    End Sub

    Public Sub SetFieldCOBID(ByVal COBID As Integer)

        Dim canControl As QdCan = QdCan.Instance(False)
        ' Index 0x1400 is CANopen's first RPDO communication parameter: subindex 1 takes the
        ' COB-ID and subindex 2 the transmission type.
        canControl.WriteSDO(ID, &H1400, 1, COBID, TCanType.S32)
        canControl.WriteSDO(ID, &H1400, 2, 254, TCanType.U8)

    End Sub


End Class
End Namespace
