Partial Public Class Thermometer

    ''' <summary>
    ''' Prepares the tables and modules for one procedure, following the flags of its SetupClass.
    ''' Tables come from the database or the CFG file before they are sent to the TCM, and the MR
    ''' table checks run after any MR table has been sent. Nothing is done unless PerformSetup is
    ''' set; SetupHasBeenPerformed then records it for a restart.
    ''' </summary>
    Private Sub PerformSetup(ByVal setup As SetupClass)
        If Not setup.PerformSetup Then Return

        'R vs. T table
        If setup.GetTableFromDatabase Then
            RT_Table = New QDTablesDLL.Table
            RT_Table.ReadFromDatabase(TableIDOrSerialNumber(setup.DatabaseTableID))
        ElseIf setup.GetTableFromCFGFile Then
            RT_Table = New QDTablesDLL.Table(CFGFileInfo.FileName)
            'The CFG file holds no table ID, so the table is named for the thermometer
            RT_Table.SetID(SerialNumberInfo.SerialNumber, "ThermCal table", "")
        End If
        If setup.SendTableToTCM Then
            If RT_Table Is Nothing Then Throw New ThermometerException("No R vs. T table to send to the TCM for thermometer " & SerialNumberInfo.SerialNumber & ".")
            RT_Table.WriteToModuleRAM(TCMID, TCMChannelNumber)
        End If

        'MR table
        If setup.GetMRTableFromDatabase Then
            MRTable = New QDTablesDLL.MRTable
            MRTable.ReadFromDatabase(TableIDOrSerialNumber(setup.DatabaseMRTableID))
        End If
        If setup.SendMRTableToTCM Then
            If MRTable Is Nothing Then Throw New ThermometerException("No MR table to send to the TCM for thermometer " & SerialNumberInfo.SerialNumber & ".")
            MRTable.WriteToModuleRAM(TCMID, TCMChannelNumber)
        End If
        If setup.VerifyMRTableIsOff AndAlso TCM.MRTableActive(TCMChannelNumber) Then
            Throw New ThermometerException("The MR table of thermometer " & SerialNumberInfo.SerialNumber & " is on, but it must be off.")
        End If
        If setup.VerifyMRTableIsOn AndAlso Not TCM.MRTableActive(TCMChannelNumber) Then
            Throw New ThermometerException("The MR table of thermometer " & SerialNumberInfo.SerialNumber & " is off, but it must be on.")
        End If

        'Bridges and PDOs
        If setup.StartBridge Then
            TCM.TurnOnBridgeInVoltageModeAndStartPDO(TCMChannelNumber, setup.Excitation_uV)
        End If
        If setup.SetupReceivePDOForField Then
            TCM.SetFieldCOBID(setup.FieldPDOCOBID)
        End If
        If setup.StartTTOBridge Then
            TTO.TurnOnBridgesInLimitsMode(setup.Excitation_uV)
        End If

        'MultiVu temperature control from this thermometer
        If setup.StartUserTemp Then
            LocalQDInstrumentClasses.QDInstSingleton.Instance().StartUserTemp(setup.UserTempThermometerCOBID, setup.UserTempPIDBank)
        End If

        setup.SetupHasBeenPerformed = True
    End Sub

    ''' <summary>
    ''' After a passed verification, stores the table that was verified: the R vs. T table after
    ''' TVer, the MR table after MRVer.
    ''' </summary>
    Private Sub PerformPostVerificationOperations(ByVal ops As PostVerificationOperationsClass, ByVal isTVer As Boolean)
        Dim table As QDTablesDLL.Table
        If isTVer Then
            table = RT_Table
        Else
            table = MRTable
        End If
        If (ops.SendTableToDatabase Or ops.SendTableToSROM) And table Is Nothing Then
            Throw New ThermometerException("No table to store for thermometer " & SerialNumberInfo.SerialNumber & ".")
        End If

        If ops.SendTableToDatabase Then
            table.SendToDatabase()
        End If
        If ops.SendTableToSROM Then
            table.WriteToModuleSROM(ops.NodeID, ops.SROMNumber, ops.SROMSection)
        End If
    End Sub

    ''' <summary>
    ''' A blank database ID stands for the thermometer's serial number.
    ''' </summary>
    Private Function TableIDOrSerialNumber(ByVal databaseID As String) As String
        If databaseID = "" Then Return SerialNumberInfo.SerialNumber
        Return databaseID
    End Function

End Class
