' Moves the interface key object of a device from its input bus to a new output bus. The change is
' checked against the allowed bus combinations in lcDT_AS_BUS_INTERFACE and recorded, an interface
' address is computed and copied down the chain of connected buses, and the chain hanging off the
' old output bus is cleared. The public entry points return a busy code while lcBusy is set and
' otherwise hand off to the ACT worker. All database writes share one project transaction on
' lcSqlConnector. Cache edits are undone from a snapshot of every bus address whenever that
' transaction is rolled back. A small hex check for identifiers of up to eight characters is
' included as well.
Imports CalraVia.Core
Imports CalraVia.Core.Asynch
Imports CyneVex
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class ConnectorInterface

#Region "Cache Data"

#End Region


#Region "ACTDeleteBusInterface"
    ''' <summary>
    ''' Accepts only 1 to 8 hex digits and nothing else. For example "1A2B" and "12345678" pass,
    ''' while "123456789" (too long), "G1" (not hex) and " 1A" fail; the last fails because \A and
    ''' \z anchor the pattern to the whole string, so the space cannot match.
    ''' </summary>
    Private Function isValidAID(ByVal aidToCheck As String) As Boolean

        If aidToCheck Is Nothing Then Return False
        ' Or evaluates both sides, which works only because the Nothing case has already returned;
        ' whitespace-only input is rejected here by Trim.
        If aidToCheck.Trim = "" Or aidToCheck.Length > 8 Then Return False

        Return Text.RegularExpressions.Regex.IsMatch(aidToCheck, "\A\b[0-9a-fA-F]+\b\z")
    End Function


    ''' <summary>
    ''' Returns enBusy without touching any state while another operation holds lcBusy; otherwise
    ''' the whole update runs in ACTUpdateInterface.
    ''' </summary>
    Public Function UpdateInterface(ByVal ID_RT_OBJECT As Integer, ByVal ID_RT_BUS_OUT As Integer) As enUpdateInterface

        If lcBusy Then Return enUpdateInterface.enBusy
        Return ACTUpdateInterface(ID_RT_OBJECT, ID_RT_BUS_OUT)

    End Function
    
#End Region

    ''' <summary>
    ''' Returns enNoError only after the link, the address chain and the reset of the old chain are
    ''' all committed. Every failure after the transaction starts rolls it back, and after the
    ''' snapshot is taken it also restores the cached bus addresses. Unexpected exceptions become
    ''' enGenericError.
    ''' </summary>
    Private Function ACTUpdateInterface(ByVal ID_RT_OBJECT As Integer, ByVal ID_RT_BUS_OUT As Integer) As enUpdateInterface

        Ins2Log("UpdateInterface", "========= Start procedure =========")

        Dim myOldAddresses As List(Of KeyValuePair(Of BTBus, String)) = Nothing

        Try
            If Not lcLibInit Then
                Ins2Log("ACTUpdateInterface", "Lib not Init")
                Return enUpdateInterface.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("ACTUpdateInterface", "Project not Init")
                Return enUpdateInterface.enProjectNotinitialise
            End If

            ' Pairs every cached device with each of its key objects whose ID_RT_Object matches;
            ' Count and For Each each run the query again.
            Dim myQuery = From qDevice In lcCacheBtDevice.AsEnumerable, qKO In qDevice.GetKeyObjects()
                          Where qKO.ID_RT_Object = ID_RT_OBJECT
                          Select myQueryKO = qKO, myQueryDevice = qDevice

            If myQuery.Count > 0 Then
                ' Only the first matching pair is handled, because every path through the body
                ' ends in a Return.
                For Each myResult In myQuery
                    Dim myKO As KeyObject = myResult.myQueryKO
                    Dim myDevice As BTDevice = myResult.myQueryDevice
                    ' The device's input bus stays fixed; only its output bus is being replaced,
                    ' and the old one is kept so its chain can be cleared later.
                    Dim ID_RT_Bus_In As Integer = myDevice.ID_RT_Bus
                    Dim ID_RT_Bus_Out_Old As Integer = myDevice.ID_RT_Bus_Out

                    If myKO.Is_Interface Then
                        Ins2Log("UpdateInterface", "Found KO interface")

                        ' Looks up both the input bus and the requested output bus among the
                        ' installation's buses in a single pass.
                        Dim myBusses = From qBus In lcCacheBTInstallation.GetBTBuss.AsEnumerable
                                       Where qBus.ID_RT_Bus = ID_RT_Bus_In Or qBus.ID_RT_Bus = ID_RT_BUS_OUT
                                       Select qBus

                        If myBusses.Count > 0 Then
                            Dim myBusIn As BTBus = Nothing
                            Dim myBusOut As BTBus = Nothing

                            ' Because Select Case takes the first matching Case, asking for the
                            ' input bus as the output leaves myBusOut as Nothing, and the call
                            ' ends with enKeyObjectNotValid.
                            For Each myBus As BTBus In myBusses
                                Select Case myBus.ID_RT_Bus
                                    Case ID_RT_Bus_In
                                        myBusIn = myBus
                                    Case ID_RT_BUS_OUT
                                        myBusOut = myBus
                                End Select
                            Next

                            If myBusIn Is Nothing Or myBusOut Is Nothing Then
                                Return enUpdateInterface.enKeyObjectNotValid
                            End If

                            Ins2Log("UpdateInterface", String.Format("Found ID_BUS_IN:{0} ID_BUS_OUT:{1} ", myBusIn.Id_Bus, myBusOut.Id_Bus))

                            ' The allowed-combination table is keyed on the buses' Id_Bus values,
                            ' not on the ID_RT_Bus values used everywhere else in this method.
                            Dim myAllowed = From qRow In lcDT_AS_BUS_INTERFACE.AsEnumerable
                                            Where CStr(qRow("ID_OBJECT")) = myKO.ID_Object And CInt(qRow("ID_BUS_IN")) = myBusIn.Id_Bus And CInt(qRow("ID_BUS_OUT")) = myBusOut.Id_Bus
                                            Select qRow

                            If myAllowed.Count > 0 Then
                                ' A result of 0 means no transaction was opened, so this path
                                ' returns without a rollback.
                                Dim res As Integer = CInt(lcSqlConnector.BeginTransaction4Project())
                                If res = 0 Then
                                    Return enUpdateInterface.enDataInputError
                                End If

                                Ins2Log("UpdateInterface", "Bus interconnection OK")

                                ' Records the new input-to-output link inside the transaction; if
                                ' this fails, nothing else has been written yet.
                                res = CInt(lcSqlConnector.SetRT_AS_BUS_INTERFACE(ID_RT_OBJECT, CInt(myKO.ID_Object), ID_RT_Bus_In, ID_RT_BUS_OUT))
                                If res = 0 Then
                                    lcSqlConnector.RollbackTransaction4Project()
                                    Return enUpdateInterface.enBusConnectionNotValid
                                End If

                                ' Collects the device's I3 and I4 settings, matching names
                                ' regardless of case. If a device has neither setting, the link is
                                ' rolled back.
                                Dim myConfs = From qConf In myDevice.GetBTConfs()
                                              Where qConf.Name.ToUpper = "I3" Or qConf.Name.ToUpper = "I4"
                                              Select qConf

                                If myConfs.Count > 0 Then
                                    Dim I3 As String = ""
                                    Dim I4 As String = ""
                                    Dim Interface_Address As String = ""

                                    For Each myConf As BTConf In myConfs
                                        Select Case myConf.Name.ToUpper
                                            Case "I3"
                                                I3 = myConf.ConfValue
                                            Case "I4"
                                                I4 = myConf.ConfValue
                                        End Select
                                    Next

                                    ' Chooses the address to put on the output bus from the key
                                    ' object's ID_Object. For example, object 74 with I3 "01" and
                                    ' I4 "02" gives "#4#0102", while objects 75 and 85 copy the
                                    ' input bus's current address.
                                    Select Case myKO.ID_Object
                                        Case 78
                                            Interface_Address = "#2"
                                        Case 74
                                            Interface_Address = "#4#" & I3 & I4
                                        Case 75, 85
                                            Interface_Address = myBusIn.Interface_Address
                                        Case Else
                                            Interface_Address = ""
                                    End Select

                                    Ins2Log("UpdateInterface", String.Format("Found Interface_Address:{0} ", Interface_Address))

                                    Dim resAddress As SqlConnector.enResultUpdateBusInterface_Address = SqlConnector.enResultUpdateBusInterface_Address.enNoError
                                    If resAddress = SqlConnector.enResultUpdateBusInterface_Address.enNoError Then
                                        ' Snapshots the address of every cached bus before the
                                        ' first cache edit, so RestoreBusAddresses can undo this
                                        ' call and ResetBus's cache changes; the database side is
                                        ' undone by the rollback instead.
                                        myOldAddresses = lcCacheBTInstallation.GetBTBuss.AsEnumerable.Select(Function(qBus) New KeyValuePair(Of BTBus, String)(qBus, qBus.Interface_Address)).ToList()
                                        ' The cache is updated before the database write, which is
                                        ' why a failed write below restores the snapshot as well
                                        ' as rolling back.
                                        myBusOut.Interface_Address = Interface_Address
                                        res = CInt(lcSqlConnector.ResultUpdateInterface_Address4BUS(myBusOut.ID_RT_Bus, myBusOut.Interface_Address))
                                        If res = 0 Then
                                            RestoreBusAddresses(myOldAddresses)
                                            lcSqlConnector.RollbackTransaction4Project()
                                            Return enUpdateInterface.enBusConnectionNotValid
                                        End If

                                        Dim myDS As DataSet = Nothing
                                        ' Reads the interconnection rows again, so the walk below
                                        ' follows the links as this connector reports them during
                                        ' the transaction.
                                        Dim resGet As SqlConnector.enGetRT_AS_BUS_INTERFACE = lcSqlConnector.GetRT_AS_BUS_INTERFACE(myDS)
                                        If resGet = SqlConnector.enGetRT_AS_BUS_INTERFACE.enNoError Then
                                            If myDS.Tables.Count > 0 Then
                                                Dim myDT As DataTable = Nothing
                                                myDT = myDS.Tables("RT_AS_BUS_INTERFACE")
                                                If myDT IsNot Nothing Then
                                                    ' The walk starts at the new output bus, whose
                                                    ' address was already written above.
                                                    Dim ID_RT_Bus_Next As Integer = myBusOut.ID_RT_Bus
                                                    Dim myEnd As Boolean = True
                                                    Dim myWalked As New List(Of Integer)
                                                    ' Walks the chain downstream from the new output
                                                    ' bus. Each pass finds a row whose ID_BUS_IN is the
                                                    ' current bus, copies the address to that row's
                                                    ' ID_BUS_OUT bus and moves on to it. The walk ends
                                                    ' when no row starts at the current bus, or when it
                                                    ' comes back to a bus already walked. For
                                                    ' example, with rows 10→11 and 11→12, starting at 10
                                                    ' updates buses 11 and 12.
                                                    Do
                                                        myEnd = True
                                                        ' Recording each bus before moving on lets the Loop
                                                        ' Until test stop at a cycle such as 10→11→10
                                                        ' instead of looping forever.
                                                        myWalked.Add(ID_RT_Bus_Next)
                                                        Dim myRows = From qRow In myDT.AsEnumerable
                                                                     Where CInt(qRow("ID_BUS_IN")) = ID_RT_Bus_Next
                                                                     Select qRow

                                                        If myRows.Count > 0 Then
                                                            myEnd = False
                                                            ' Only the first row leaving the current bus is
                                                            ' followed (Exit For below), so a bus with several
                                                            ' outgoing links passes the address down just one
                                                            ' branch.
                                                            For Each myRow As DataRow In myRows
                                                                Dim ID_Bus_Out As Integer = CInt(myRow("ID_BUS_OUT"))
                                                                Dim myNextBusses = From qBus In lcCacheBTInstallation.GetBTBuss.AsEnumerable
                                                                                   Where qBus.ID_RT_Bus = ID_Bus_Out
                                                                                   Select qBus

                                                                If myNextBusses.Count > 0 Then
                                                                    ' Only the first cached bus with that ID is updated;
                                                                    ' a bus that is not cached gets no write, but the
                                                                    ' walk still moves on to it.
                                                                    For Each myNextBus As BTBus In myNextBusses
                                                                        myNextBus.Interface_Address = Interface_Address
                                                                        res = CInt(lcSqlConnector.ResultUpdateInterface_Address4BUS(myNextBus.ID_RT_Bus, myNextBus.Interface_Address))
                                                                        If res = 0 Then
                                                                            RestoreBusAddresses(myOldAddresses)
                                                                            lcSqlConnector.RollbackTransaction4Project()
                                                                            Return enUpdateInterface.enBusConnectionNotValid
                                                                        End If
                                                                        Exit For
                                                                    Next
                                                                End If

                                                                ' Moves the walk to the output of the row just
                                                                ' followed, whether or not that bus was in the
                                                                ' cache.
                                                                ID_RT_Bus_Next = ID_Bus_Out
                                                                Exit For
                                                            Next
                                                        End If
                                                    Loop Until myEnd OrElse myWalked.Contains(ID_RT_Bus_Next)

                                                    ' ID_RT_BUS_OUT holds the new value here.
                                                    ' The old chain is cleared only when the output
                                                    ' really changed, because otherwise the reset would
                                                    ' blank the address that was just written. This runs
                                                    ' before the commit, so a failed reset rolls back
                                                    ' the whole link.
                                                    If ID_RT_BUS_OUT <> ID_RT_Bus_Out_Old Then
                                                        ' ResetBus writes inside the same open transaction
                                                        ' and does not commit, so its database writes are
                                                        ' undone by the rollback here and its cache edits by
                                                        ' the snapshot.
                                                        res = CInt(ResetBus(ID_RT_Bus_Out_Old))
                                                        If res = 0 Then
                                                            RestoreBusAddresses(myOldAddresses)
                                                            lcSqlConnector.RollbackTransaction4Project()
                                                            Return enUpdateInterface.enBusConnectionNotValid
                                                        End If
                                                    End If

                                                    ' If the commit fails, a rollback is attempted only
                                                    ' while the connector still reports an open
                                                    ' transaction.
                                                    If lcSqlConnector.CommitTransaction4Project() = False Then
                                                        RestoreBusAddresses(myOldAddresses)
                                                        If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
                                                        Return enUpdateInterface.enBusConnectionNotValid
                                                    End If
                                                    ' The device's cached output bus changes only after
                                                    ' a successful commit, so a failed call keeps the
                                                    ' old value for the next attempt's reset check.
                                                    myDevice.ID_RT_Bus_Out = ID_RT_BUS_OUT
                                                    Return enUpdateInterface.enNoError
                                                Else
                                                    ' A missing RT_AS_BUS_INTERFACE table, an empty
                                                    ' DataSet or a failed read all end the same way as a
                                                    ' failed write.
                                                    RestoreBusAddresses(myOldAddresses)
                                                    lcSqlConnector.RollbackTransaction4Project()
                                                    Return enUpdateInterface.enBusConnectionNotValid
                                                End If
                                            Else
                                                RestoreBusAddresses(myOldAddresses)
                                                lcSqlConnector.RollbackTransaction4Project()
                                                Return enUpdateInterface.enBusConnectionNotValid
                                            End If
                                        Else
                                            RestoreBusAddresses(myOldAddresses)
                                            lcSqlConnector.RollbackTransaction4Project()
                                            Return enUpdateInterface.enBusConnectionNotValid
                                        End If
                                    Else
                                        lcSqlConnector.RollbackTransaction4Project()
                                        Return enUpdateInterface.enBusConnectionNotValid
                                    End If
                                Else
                                    lcSqlConnector.RollbackTransaction4Project()
                                    Return enUpdateInterface.enBusConnectionNotValid
                                End If
                            Else
                                ' No allowed row was found, so no transaction has been opened yet
                                ' and nothing needs undoing.
                                Return enUpdateInterface.enBusConnectionNotValid
                            End If
                        Else
                            ' Either the input or the requested output bus is not in the
                            ' installation cache.
                            Return enUpdateInterface.enKeyObjectNotValid
                        End If
                    Else
                        ' The matching key object is not an interface, so the device's buses are
                        ' left alone.
                        Return enUpdateInterface.enKeyObjectNotValid
                    End If
                Next
            Else
                Return enUpdateInterface.enKeyObjectNotValid
            End If

            Return enUpdateInterface.enBusConnectionNotValid

        Catch ex As Exception
            ' The cache is restored only if the snapshot was already taken; the rollback is issued
            ' regardless of how far the method got.
            Ins2Log("ACTUpdateInterface", ex.ToString)
            If myOldAddresses IsNot Nothing Then RestoreBusAddresses(myOldAddresses)
            lcSqlConnector.RollbackTransaction4Project()
            Return enUpdateInterface.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Writes each saved address back onto the same BTBus object. Only the cache changes; buses
    ''' added after the snapshot are left as they are.
    ''' </summary>
    Private Sub RestoreBusAddresses(ByVal oldAddresses As List(Of KeyValuePair(Of BTBus, String)))
        For Each myPair As KeyValuePair(Of BTBus, String) In oldAddresses
            myPair.Key.Interface_Address = myPair.Value
        Next
    End Sub

    ''' <summary>
    ''' Clears the interface address of the given bus and of every bus reached from it along the
    ''' interconnection chain, in the cache and in the database. Returns False if the
    ''' interconnection data cannot be read, the table is missing or an address cannot be written,
    ''' and True even when the bus is not cached.
    ''' </summary>
    Private Function ResetBus(ByVal ID_RT_Bus2Reset As Integer) As Boolean

        Ins2Log("ResetBus", "========= Start procedure =========")

        Try
            Dim myDS As DataSet
            ' Stays empty throughout, so every write in this method clears the address.
            Dim Interface_Address As String = ""
            myDS = Nothing

            ' Must run with lcCacheBTInstallation set, which ACTUpdateInterface checks before
            ' calling.
            Dim resGet As SqlConnector.enGetRT_AS_BUS_INTERFACE = lcSqlConnector.GetRT_AS_BUS_INTERFACE(myDS)
            If resGet = SqlConnector.enGetRT_AS_BUS_INTERFACE.enNoError Then
                If myDS.Tables.Count > 0 Then
                    Dim res As Integer
                    Dim myDT As DataTable

                    Dim myBusses = From qBus In lcCacheBTInstallation.GetBTBuss.AsEnumerable
                                   Where qBus.ID_RT_Bus = ID_RT_Bus2Reset
                                   Select qBus

                    ' The starting bus is cleared before the table check below, so a missing table
                    ' returns False after one write; the caller's rollback and snapshot undo that
                    ' write.
                    If myBusses.Count > 0 Then
                        For Each myBus As BTBus In myBusses
                            myBus.Interface_Address = Interface_Address
                            res = CInt(lcSqlConnector.ResultUpdateInterface_Address4BUS(myBus.ID_RT_Bus, myBus.Interface_Address))
                            If res = 0 Then Return False
                            Exit For
                        Next
                    End If

                    myDT = Nothing
                    myDT = myDS.Tables("RT_AS_BUS_INTERFACE")
                    If myDT IsNot Nothing Then
                        Dim ID_RT_Bus_Next As Integer = ID_RT_Bus2Reset
                        Dim myEnd As Boolean = True
                        Dim myWalked As New List(Of Integer)
                        ' Follows the same walk as ACTUpdateInterface: first outgoing row only,
                        ' first cached bus only, and it stops at a dead end or at a bus already
                        ' visited.
                        Do
                            myEnd = True
                            myWalked.Add(ID_RT_Bus_Next)
                            Dim myRows = From qRow In myDT.AsEnumerable
                                         Where CInt(qRow("ID_BUS_IN")) = ID_RT_Bus_Next
                                         Select qRow

                            If myRows.Count > 0 Then
                                myEnd = False
                                For Each myRow As DataRow In myRows
                                    Dim myNextBusses As IEnumerable(Of BTBus)
                                    Dim ID_Bus_Out As Integer = CInt(myRow("ID_BUS_OUT"))
                                    myNextBusses = From qBus In lcCacheBTInstallation.GetBTBuss.AsEnumerable
                                                   Where qBus.ID_RT_Bus = ID_Bus_Out
                                                   Select qBus

                                    If myNextBusses.Count > 0 Then
                                        For Each myNextBus As BTBus In myNextBusses
                                            myNextBus.Interface_Address = Interface_Address
                                            res = CInt(lcSqlConnector.ResultUpdateInterface_Address4BUS(myNextBus.ID_RT_Bus, myNextBus.Interface_Address))
                                            If res = 0 Then Return False
                                            Exit For
                                        Next
                                    End If

                                    ID_RT_Bus_Next = ID_Bus_Out
                                    Exit For
                                Next
                            End If
                        Loop Until myEnd OrElse myWalked.Contains(ID_RT_Bus_Next)

                        ' Reaching this point means every cached bus along the chain was cleared,
                        ' including the case where nothing was cached.
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Ins2Log("ResetBus", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns enBusy while lcBusy is set; otherwise the result, and what ends up in the BTBusses
    ''' argument passed by reference, come from ACTListBusOutByInterface.
    ''' </summary>
    Public Function ListBusOutByInterface(ByVal ID_RT_OBJECT As Integer, ByRef BTBusses As List(Of BTBus)) As enListBusOutByInterface

        If lcBusy Then Return enListBusOutByInterface.enBusy
        Return ACTListBusOutByInterface(ID_RT_OBJECT, BTBusses)

    End Function

End Class
