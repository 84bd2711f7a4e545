Imports System.Data.SQLite
Imports System.Xml
Imports System.Threading
Imports System.Data.OleDb
Imports RalteRo.Observer
Imports System.Reflection.Assembly
Imports System.Xml.Xpath
Imports System.IO

''' <summary>
''' Connects callers to the application's stored and live data: SQLite databases whose paths come
''' from generalserverconf.xml, a KSL450Manager holding tank and draft configuration, a
''' ShipmasterPLCManager exposing valve and pump registers, and optionally an HDLCPPP.clsMoteData
''' object for wireless sensor readings. Each constructor reads the XML settings first and then
''' calls Startup, which sizes the per-tcmId arrays and launches a background loop. That loop wakes
''' every 500 ms to update each machine's running state and accumulated run time, both in memory and
''' in actTcmStatus. At each subscription interval it also notifies registered observers and polls
''' the motes. Request methods query or update SQLite rows, or copy values between the managers and
''' the passed data objects, while PLC reads and writes are serialized through smPLCMgr.TakeBusy and
''' released by clearing Busy.
''' </summary>
Public Class DataManager
    Implements IDisposable

    ''' <summary>
    ''' Stays Nothing unless a constructor receives one; in that case getPlcData builds its list
    ''' only from the offline values set by storeRunningMode.
    ''' </summary>
    Private modbusManager As ModbusManager
    ''' <summary>
    ''' Most kslMgr calls sit inside Try blocks, so when this is Nothing the resulting
    ''' NullReferenceException is only logged and the passed object keeps whatever was filled before
    ''' the failure.
    ''' </summary>
    Private kslMgr As KSL450Manager
    Private smPLCMgr As ShipmasterPLCManager
    ''' <summary>
    ''' Created by connectToHDLCPPP only when EnableHDLCPPP is True, and every mote call in the
    ''' class is guarded by that same flag.
    ''' </summary>
    Private oMote As HDLCPPP.clsMoteData

    Private _data As String = ""
    Private _plcData As Integer = -1
    Private _plcDataList As List(Of Integer)
    ''' <summary>
    ''' Doubles as the lock object for AddObserver, RemoveObserver and Notify, so a change from
    ''' another thread waits until a running Notify pass has finished iterating.
    ''' </summary>
    Private _observers As List(Of Object) = New List(Of Object)
    Private _stopWatch As Stopwatch
    Private event_thread As Thread
    ''' <summary>
    ''' The default sits under Application.StartupPath; InitWashMasterParameters replaces it with
    ''' the Database attribute of the Washmaster element. Every SQLite connection in the class is
    ''' built from either this path or LMDatabase.
    ''' </summary>
    Private WMDatabase As String = Application.StartupPath + "\washmaster.s3db"
    Private LMDatabase As String = Application.StartupPath + "\levelmaster.s3db"
    Private SMDatabase As String = Application.StartupPath + "\shipmaster.s3db"
    ''' <summary>
    ''' Declared without a type, so it is an Object; after InitDataManagerParameters it holds the
    ''' attribute string, which the worker converts at run time in Thread.Sleep and in the counter *
    ''' waitTime comparison. Example: 3000 with waitTime 500 makes Notify run on every sixth 500 ms
    ''' pass.
    ''' </summary>
    Private _subsUpdateInterval = 3000
    ''' <summary>
    ''' Used by storeTcmData in place of a pitch of 0; overwritten from the DefaultPitch attribute.
    ''' </summary>
    Private DefaultPitch As Integer = 3
    ''' <summary>
    ''' The arrays from here to CurrentAngle are indexed directly by tcmId, and initRuntimeArrays
    ''' sizes all of them to the highest tcmId + 1. The loops run 1 To NofTCM, so slot 0 is never
    ''' used by them.
    ''' </summary>
    Private TimeStart() As DateTime
    ''' <summary>
    ''' Accumulated running time in milliseconds per tcmId; readers divide by 60000 and truncate to
    ''' report whole minutes.
    ''' </summary>
    Private TimeRun() As Long
    Private TimeDiff() As Integer
    ''' <summary>
    ''' 0 or 1 per tcmId. The worker writes it to actTcmStatus.isRunning whenever it sees a change
    ''' between stopped and running.
    ''' </summary>
    Private IsRunning() As Integer
    ''' <summary>
    ''' A value of 1 tells getPlcData to replace that machine's two PLC values with OfflineRpm and
    ''' OfflineRpmAvg, all three of which storeRunningMode sets.
    ''' </summary>
    Private OfflineTCM() As Integer
    Private OfflineRpm() As Integer
    Private OfflineRpmAvg() As Integer
    ''' <summary>
    ''' Holds the latest mote angle per tcmId and the reference value it is compared against. Both
    ''' are only consulted when AngleThreshold is above 0.
    ''' </summary>
    Private MeasAngle() As Single
    Private MeasAngleOld() As Single
    Private MeasPress() As Single
    Private TcmMoteMAC() As String
    ''' <summary>
    ''' Estimated sweep position used by readTcmSubscriptionData. A negative value marks the
    ''' descending half of the sweep and holds minus the angle.
    ''' </summary>
    Private CurrentAngle() As Single
    ''' <summary>
    ''' This is the highest tcmId found in actTcmStatus, not the row count, and every per-machine
    ''' loop runs 1 To NofTCM.
    ''' </summary>
    Private NofTCM As Integer
    Private EnableHDLCPPP As Boolean = False
    Private NumberOfMotes As Integer = 1
    ''' <summary>
    ''' A value of 0 selects running detection from PLC rpm in WorkThreadFunction. A positive value
    ''' selects detection from mote angle changes, which also uses AngleMinDetectLevel and
    ''' AnglePollTime (in milliseconds).
    ''' </summary>
    Private AngleThreshold As Single = 0.0F
    Private AngleMinDetectLevel As Single = 0.5F
    Private AnglePollTime As Integer = 35000

    ''' <summary>
    ''' Result of the most recent mote call, where 0 is treated as failure; it is written both by
    ''' the worker thread and by storeMoteDigitalOutput and storeMeshControl.
    ''' </summary>
    Private ret As Int16 = 0
    ''' <summary>
    ''' Filled by oMote.GetMoteData1 on the worker thread, after Startup sizes each to NumberOfMotes
    ''' entries; index j in every array belongs to the mote whose MAC is strMoteMac(j).
    ''' </summary>
    Private strMoteMac() As String = Nothing
    Private fMoteTemp() As Single = Nothing
    Private fMoteAna1() As Single = Nothing
    Private fMoteAna2() As Single = Nothing
    Private fMoteAna3() As Single = Nothing
    Private fMoteAna4() As Single = Nothing
    Private fMoteAna5() As Single = Nothing

    ''' <summary>
    ''' The Init calls must run before Startup, because Startup reads EnableHDLCPPP, NumberOfMotes
    ''' and WMDatabase, and the worker it launches sleeps for _subsUpdateInterval. This overload
    ''' sets no managers at all.
    ''' </summary>
    Public Sub New()
        InitWashMasterParameters()
        InitLevelMasterParameters()
        InitDataManagerParameters()
        Startup()
    End Sub

    ''' <summary>
    ''' Only non-Nothing managers are stored, so passing Nothing leaves the field Nothing. The
    ''' parameters are never reassigned, so ByRef does not change the caller's variables.
    ''' </summary>
    Public Sub New(ByRef mbScan As ModbusManager, ByRef ksl As KSL450Manager)
        InitWashMasterParameters()
        InitLevelMasterParameters()
        InitDataManagerParameters()
        If mbScan IsNot Nothing Then
            modbusManager = mbScan
        End If
        If ksl IsNot Nothing Then
            kslMgr = ksl
        End If
        Startup()
    End Sub

    ''' <summary>
    ''' This is the only overload that loads the Shipmaster element, so the other two leave
    ''' SMDatabase at its default path.
    ''' </summary>
    Public Sub New(ByRef mbScan As ModbusManager, ByRef ksl As KSL450Manager, ByRef smPLC As ShipmasterPLCManager)
        InitWashMasterParameters()
        InitLevelMasterParameters()
        InitShipMasterParameters()
        InitDataManagerParameters()
        If mbScan IsNot Nothing Then
            modbusManager = mbScan
        End If
        If ksl IsNot Nothing Then
            kslMgr = ksl
        End If
        If smPLC IsNot Nothing Then
            smPLCMgr = smPLC
        End If
        Startup()
    End Sub

    ''' <summary>
    ''' Always returns 1. Failures inside initRuntimeArrays are only logged, whereas an exception
    ''' from connectToHDLCPPP propagates out of Startup and therefore out of the constructor.
    ''' </summary>
    Public Function Startup() As Long
        Dim start As Long = 0
        _stopWatch = New Stopwatch
        _stopWatch.Start()
        ' The worker reads arrays that initRuntimeArrays allocates a few lines below; it first
        ' sleeps for _subsUpdateInterval before touching them.
        event_thread = New Thread(AddressOf WorkThreadFunction)
        ' A background thread, so the endless worker loop does not keep the process alive at
        ' shutdown.
        event_thread.IsBackground = True
        ' A freshly created Thread is never alive before Start, so this test always passes.
        If event_thread.IsAlive = False Then
            event_thread.Start()
        End If
        ' Example: tcmIds 1, 2 and 5 give NofTCM = 5 and arrays of length 6, with slots 3 and 4
        ' keeping default values (0 or Nothing).
        NofTCM = initRuntimeArrays()

        If EnableHDLCPPP = True Then
            connectToHDLCPPP()

            ' An upper bound of NumberOfMotes - 1 gives exactly NumberOfMotes slots; 4 motes give
            ' indexes 0 to 3. These arrays are sized only after connectToHDLCPPP returns, so a
            ' failed connect leaves them Nothing.
            ReDim strMoteMac(Me.NumberOfMotes - 1)
            ReDim fMoteTemp(Me.NumberOfMotes - 1)
            ReDim fMoteAna1(Me.NumberOfMotes - 1)
            ReDim fMoteAna2(Me.NumberOfMotes - 1)
            ReDim fMoteAna3(Me.NumberOfMotes - 1)
            ReDim fMoteAna4(Me.NumberOfMotes - 1)
            ReDim fMoteAna5(Me.NumberOfMotes - 1)
        End If

        start = 1
        Return start
    End Function

    ''' <summary>
    ''' Makes two passes over actTcmStatus: the first finds the largest tcmId to size the arrays,
    ''' and the second copies each row's state into the slot named by its tcmId. If the first query
    ''' fails, max stays 0 and every array gets a single unused slot, so loops over 1 To NofTCM do
    ''' nothing.
    ''' </summary>
    Public Function initRuntimeArrays() As Integer

        'Get number of actTCM records
        Dim max As Integer
        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select tcmId from actTcmStatus"
            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                ' reader.Item returns an Object, so the comparison and the assignment convert at
                ' run time. Rows need non-negative integer tcmIds for the array indexing in the
                ' second pass.
                If max < reader.Item("tcmId") Then
                    max = reader.Item("tcmId")
                End If
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        ' ReDim without Preserve discards earlier contents, so calling this again also resets run
        ' times, angles and offline overrides.
        ReDim TimeRun(max)
        ReDim TimeDiff(max)
        ReDim TimeStart(max)
        ReDim IsRunning(max)
        ReDim CurrentAngle(max)
        ReDim OfflineTCM(max)
        ReDim OfflineRpm(max)
        ReDim OfflineRpmAvg(max)
        ReDim MeasAngle(max)
        ReDim MeasAngleOld(max)
        ReDim MeasPress(max)
        ReDim TcmMoteMAC(max)

        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select tcmId, isRunning, angleMin, offlineTCM, moteMAC from actTcmStatus"
            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                ' A duplicate tcmId overwrites the same slot with the later row. A DBNull moteMAC
                ' becomes an empty string through ToString, and the worker treats an empty string
                ' as having no mote.
                IsRunning(reader.Item("tcmId")) = reader.Item("isRunning")
                CurrentAngle(reader.Item("tcmId")) = reader.Item("angleMin")
                OfflineTCM(reader.Item("tcmId")) = reader.Item("offlineTCM")
                TcmMoteMAC(reader.Item("tcmId")) = reader.Item("moteMAC").ToString
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        ' Starting every clock now means the worker's first accumulation for a machine already
        ' marked running measures from initialisation.
        For i = 1 To max
            TimeStart(i) = DateTime.Now
        Next

        Return max
    End Function

    ''' <summary>
    ''' Writes the editable settings of one machine into its actTcmStatus row, matched on tcmid. A
    ''' tcmId with no matching row updates nothing and raises no error. Each value is inserted as
    ''' quoted text built with ToString.
    ''' </summary>
    Public Sub storeTcmData(tcm As TCM)

        Try
            ' The subscription and report calculations divide the angle span by the stored pitch,
            ' which is why a pitch of 0 is replaced before saving.
            If tcm.pitch = 0 Then
                tcm.pitch = DefaultPitch
            End If
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            Dim strCmd As String = "UPDATE actTcmStatus Set pitch='" & tcm.pitch.ToString & "', speed='" & tcm.speed.ToString & "', timeSet='" & tcm.timeSet.ToString & "', cargoAfter='" & tcm.cargoAfter.ToString & "', cargoBefore='" & tcm.cargoBefore.ToString & "', washMedia='" & tcm.washMedia.ToString & "', angleMax='" & tcm.angleMax.ToString & "', angleMin='" & tcm.angleMin.ToString & "', isset='" & tcm.isSet.ToString & "' WHERE tcmid='" & tcm.tcmId.ToString & "'"
            mycommand.CommandText = strCmd
            mycommand.ExecuteScalar()
            mycommand.Dispose()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Persists the offline flag first, then copies the flag, rpm and average rpm into memory,
    ''' where getPlcData reads them. The range check keeps a tcmId beyond the arrays from throwing,
    ''' but the database write has already happened for that id.
    ''' </summary>
    Public Sub storeRunningMode(trm As TRM)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            Dim strCmd As String = "UPDATE actTcmStatus Set offlineTCM='" & trm.offlineTCM.ToString & "' WHERE tcmid='" & trm.tcmId.ToString & "'"
            mycommand.CommandText = strCmd
            mycommand.ExecuteScalar()
            mycommand.Dispose()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        If trm.tcmId >= 0 AndAlso trm.tcmId <= UBound(OfflineTCM) Then
            OfflineTCM(trm.tcmId) = trm.offlineTCM
            OfflineRpm(trm.tcmId) = trm.offlineRpm
            OfflineRpmAvg(trm.tcmId) = trm.offlineRpmAvg
        End If
    End Sub

    ''' <summary>
    ''' Each pair gets its own connection and Try, so one failed update is logged and the rest still
    ''' run; an empty array has UBound -1 and skips the loop. TcmMoteMAC in memory is filled only by
    ''' initRuntimeArrays, so the worker keeps matching the old MACs until that runs again.
    ''' </summary>
    Public Sub storeTcmMac(tmmac() As TMMAC)
        Dim i As Integer
        Dim co As Integer

        co = UBound(tmmac)
        For i = 0 To co
            Try
                Debug.Print(tmmac(i).tcmId.ToString & " " & tmmac(i).moteMac.ToString)
                Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
                conn.Open()
                Dim mycommand = New SQLiteCommand(conn)
                Dim strCmd As String = "UPDATE actTcmStatus Set moteMAC=@moteMac WHERE tcmid=@tcmId"
                mycommand.CommandText = strCmd
                mycommand.Parameters.AddWithValue("@moteMac", tmmac(i).moteMac.ToString)
                mycommand.Parameters.AddWithValue("@tcmId", tmmac(i).tcmId.ToString)
                mycommand.ExecuteScalar()
                mycommand.Dispose()
                conn.Close()
            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Fills the passed object from its actTcmStatus row. If no row matches, every field keeps its
    ''' incoming value; if several rows match, the last one read wins.
    ''' </summary>
    Public Sub readTcmData(tcm As TCM)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select * from actTcmStatus  where tcmId=" & tcm.tcmId

            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                tcm.tcmId = reader.Item("tcmId")
                tcm.pitch = reader.Item("pitch")
                tcm.speed = reader.Item("speed")
                tcm.timeSet = reader.Item("timeSet")
                tcm.cargoAfter = reader.Item("cargoAfter")
                tcm.cargoBefore = reader.Item("cargoBefore")
                tcm.angleMax = reader.Item("angleMax")
                tcm.angleMin = reader.Item("angleMin")
                tcm.washMedia = reader.Item("washMedia")
                tcm.isSet = reader.Item("isSet")
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Fills one tank's settings from two sources: liquidType and doubleMeasuring come from the
    ''' tanks table in LMDatabase, and the rest from kslMgr. tankId is 1-based and kslMgr's arrays
    ''' are read 0-based, hence tankId - 1; tankId 3 reads slot 2. Separate Try blocks let the
    ''' manager values be copied even when the query fails.
    ''' </summary>
    Public Sub readLevelTankSettingsData(lttd As LTTD)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & LMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select liquidType, doubleMeasuring from tanks where tankId=" & lttd.tankId

            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                lttd.liquidType = reader.Item("liquidType")
                lttd.doubleMeasuring = reader.Item("doubleMeasuring")
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Try
            If kslMgr.getNoOfTanks > 0 Then
                kslMgr.FillTankAuxData()

                lttd.tankCode = kslMgr.TankCode(lttd.tankId - 1)
                lttd.tankName = kslMgr.TName(lttd.tankId - 1)
                lttd.maxLevel = kslMgr.MaxLevel(lttd.tankId - 1)
                lttd.maxVolume = kslMgr.MaxVolume(lttd.tankId - 1)
                lttd.highHighLevel = kslMgr.HHLevel(lttd.tankId - 1)
                lttd.highLevel = kslMgr.HLevel(lttd.tankId - 1)
                lttd.highLevelPct = kslMgr.HLevelPct(lttd.tankId - 1)
                lttd.lowLevel = kslMgr.LLevel(lttd.tankId - 1)
                lttd.lowLevelPct = kslMgr.LLevelPct(lttd.tankId - 1)
                lttd.lowLowLevel = kslMgr.LLLevel(lttd.tankId - 1)
                lttd.density = kslMgr.Density(lttd.tankId - 1)
                lttd.densityMeasuring = 0

                ' DRef gives the tank's 1-based density entry, so DRef(...) - 1 indexes DEType.
                ' densityMeasuring becomes 1 only when that entry's type is 1; otherwise it keeps
                ' the 0 set just above.
                If kslMgr.DEType(kslMgr.DRef(lttd.tankId - 1) - 1) = 1 Then
                    lttd.densityMeasuring = 1
                End If

                lttd.AP_LCF = kslMgr.AP_LCF(lttd.tankId - 1)
                lttd.CL_TCF = kslMgr.CL_TCF(lttd.tankId - 1)
                lttd.trimHeelCorrectedValues = kslMgr.THCorrOn
                lttd.temperature = kslMgr.MeanTemp(lttd.tankId - 1)
            End If

        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Reads one valve's setup block from the PLC and unpacks it in a fixed 16-value order, the
    ''' same order storeSmValveSetupData writes. A negative ValveSetupStart means no valve block is
    ''' configured, and smsv is left untouched.
    ''' </summary>
    Public Sub readSmValveSetupData(smsv As SMSV)

        If smPLCMgr.ValveSetupStart > -1 Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try

                ' Makes up to 10 attempts to take the shared busy flag, 500 ms apart, so a caller
                ' waits at most about 5 s. The block address is ValveSetupStart + (Id - 1) *
                ' ValveSetupBlockSize; for example, start 1000, block size 20 and Id 3 give
                ' address 1040 and 20 registers.
                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.ValveSetupStart + (smsv.Id - 1) * smPLCMgr.ValveSetupBlockSize
                        smPLCMgr.NofRegs = smPLCMgr.ValveSetupBlockSize
                        If smPLCMgr IsNot Nothing Then
                            oCol = smPLCMgr.getPlcData

                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
                Debug.Print("Error. Could not get data from smplc.")
            End Try
            ' When no attempt succeeds, the For loop leaves i at 11, so a flag held by another
            ' caller is not cleared. Exit For keeps i at the successful attempt, so that attempt's
            ' flag is cleared even if getPlcData threw.
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it

            ' These reads sit outside the Try. If the flag was never taken or the read failed,
            ' oCol is empty and Item(0) throws to the caller instead of leaving smsv unchanged.
            smsv.id = oCol.Item(0)
            smsv.type = oCol.Item(1)
            smsv.subType = oCol.Item(2)
            smsv.errorTimeout = oCol.Item(3)
            smsv.settlingTimeOpen = oCol.Item(4)
            smsv.settlingTimeClose = oCol.Item(5)
            smsv.gain = oCol.Item(6)

            smsv.offset = oCol.Item(7)
            smsv.openTime = oCol.Item(8)
            smsv.closeTime = oCol.Item(9)
            smsv.lsOpenHwAddr = oCol.Item(10)
            smsv.lsCloseHwAddr = oCol.Item(11)
            smsv.getPositionHwAddr = oCol.Item(12)
            smsv.solOpenHwAddr = oCol.Item(13)
            smsv.solCloseHwAddr = oCol.Item(14)
            smsv.setPositionHwAddr = oCol.Item(15)

        End If

    End Sub

    ''' <summary>
    ''' Uses the same handshake and addressing as readSmValveSetupData, but with PumpSetupStart and
    ''' PumpSetupBlockSize, and unpacks 21 values in the order storeSmPumpSetupData writes them.
    ''' </summary>
    Public Sub readSmPumpSetupData(smsp As SMSP)

        If smPLCMgr.PumpSetupStart > -1 Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try

                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        ' Example: PumpSetupStart 2000, block size 30 and Id 2 give a block at
                        ' address 2030.
                        smPLCMgr.StartAdd = smPLCMgr.PumpSetupStart + (smsp.Id - 1) * smPLCMgr.PumpSetupBlockSize
                        smPLCMgr.NofRegs = smPLCMgr.PumpSetupBlockSize
                        If smPLCMgr IsNot Nothing Then
                            oCol = smPLCMgr.getPlcData

                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
                Debug.Print("Error. Could not get data from smplc.")
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it

            ' As in the valve case, an empty oCol makes Item(0) throw out of this method.
            smsp.id = oCol.Item(0)
            smsp.type = oCol.Item(1)
            smsp.subType = oCol.Item(2)
            smsp.errorTimeout = oCol.Item(3)
            smsp.gainGeneral = oCol.Item(4)
            smsp.offsetGeneral = oCol.Item(5)
            smsp.emeStopHwAddr = oCol.Item(6)
            smsp.setRevsHwAddr = oCol.Item(7)
            smsp.increaseHwAddr = oCol.Item(8)
            smsp.decreaseHwAddr = oCol.Item(9)
            smsp.getRevsHwAddr = oCol.Item(10)
            smsp.localRemHwAddr = oCol.Item(11)
            smsp.startHwAddr = oCol.Item(12)
            smsp.stopHwAddr = oCol.Item(13)
            smsp.getPressOutlHwAddr = oCol.Item(14)
            smsp.getPressInlHwAddr = oCol.Item(15)
            smsp.PIDGain = oCol.Item(16)
            smsp.PIDIntegration = oCol.Item(17)
            smsp.PIDDerivation = oCol.Item(18)
            smsp.startedHwAddr = oCol.Item(19)
            smsp.stoppedHwAddr = oCol.Item(20)

        End If
    End Sub


    ''' <summary>
    ''' Combines distanceBetweenPipes from the tanks table with measuring-point and sensor values
    ''' from kslMgr. Lookups chain through 1-based references: the tank's LRef gives its level
    ''' entry, and LRef1 and LRef2 of that entry give its two sensors, each step subtracting 1.
    ''' Example: tankId 2, LRef(1) = 4 and LRef1(3) = 7 read RGain(6).
    ''' </summary>
    Public Sub readLevelMeasuringPointsSettingsData(lmpd As LMPD)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & LMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select distanceBetweenPipes from tanks where tankId=" & lmpd.tankId

            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                lmpd.distanceBetweenPipes = reader.Item("distanceBetweenPipes")
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        Try
            If kslMgr.getNoOfTanks > 0 Then
                lmpd.AP_MP = kslMgr.LAP_MP(kslMgr.LRef(lmpd.tankId - 1) - 1)
                lmpd.CL_MP = kslMgr.LCL_MP(kslMgr.LRef(lmpd.tankId - 1) - 1)
                lmpd.mechOffset1 = kslMgr.LMeof1(kslMgr.LRef(lmpd.tankId - 1) - 1)
                lmpd.mechOffset2 = kslMgr.LMeof2(kslMgr.LRef(lmpd.tankId - 1) - 1)
                ' Odd LType values read the R sensor arrays and even values the P arrays. Any type
                ' outside 1 to 8 leaves the sensor fields unchanged.
                Select Case kslMgr.LType(lmpd.tankId - 1)
                    Case 1, 3, 5, 7
                        lmpd.sensorGain1 = kslMgr.RGain(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorOffset1 = kslMgr.ROffset(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorName1 = kslMgr.RSensorName(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.rawData1 = kslMgr.RSensorInput(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorGain2 = kslMgr.RGain(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorOffset2 = kslMgr.ROffset(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorName2 = kslMgr.RSensorName(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.rawData2 = kslMgr.RSensorInput(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                    Case 2, 4, 6, 8
                        lmpd.sensorGain1 = kslMgr.PGain(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorOffset1 = kslMgr.POffset(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorName1 = kslMgr.PSensorName(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.rawData1 = kslMgr.PSensorInput(kslMgr.LRef1(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorGain2 = kslMgr.PGain(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorOffset2 = kslMgr.POffset(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.sensorName2 = kslMgr.PSensorName(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                        lmpd.rawData2 = kslMgr.PSensorInput(kslMgr.LRef2(kslMgr.LRef(lmpd.tankId - 1) - 1) - 1)
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Copies the two six-point tables of a tank's level sensors. The A points come from the sensor
    ''' named by LRef1 and the B points from LRef2, with each x taken from the Inn arrays and each y
    ''' from the Out arrays. The R or P family is chosen by LType parity, as in
    ''' readLevelMeasuringPointsSettingsData.
    ''' </summary>
    Public Sub readLevelLevelLinTab(lllt As LLLT)
        Try
            If kslMgr.getNoOfTanks > 0 Then
                Select Case kslMgr.LType(lllt.tankId - 1)
                    Case 1, 3, 5, 7
                        lllt.x1A = kslMgr.RInn1(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y1A = kslMgr.ROut1(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x2A = kslMgr.RInn2(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y2A = kslMgr.ROut2(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x3A = kslMgr.RInn3(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y3A = kslMgr.ROut3(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x4A = kslMgr.RInn4(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y4A = kslMgr.ROut4(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x5A = kslMgr.RInn5(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y5A = kslMgr.ROut5(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x6A = kslMgr.RInn6(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y6A = kslMgr.ROut6(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x1B = kslMgr.RInn1(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y1B = kslMgr.ROut1(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x2B = kslMgr.RInn2(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y2B = kslMgr.ROut2(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x3B = kslMgr.RInn3(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y3B = kslMgr.ROut3(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x4B = kslMgr.RInn4(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y4B = kslMgr.ROut4(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x5B = kslMgr.RInn5(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y5B = kslMgr.ROut5(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x6B = kslMgr.RInn6(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y6B = kslMgr.ROut6(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                    Case 2, 4, 6, 8
                        lllt.x1A = kslMgr.PInn1(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y1A = kslMgr.POut1(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x2A = kslMgr.PInn2(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y2A = kslMgr.POut2(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x3A = kslMgr.PInn3(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y3A = kslMgr.POut3(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x4A = kslMgr.PInn4(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y4A = kslMgr.POut4(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x5A = kslMgr.PInn5(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y5A = kslMgr.POut5(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x6A = kslMgr.PInn6(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y6A = kslMgr.POut6(kslMgr.LRef1(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x1B = kslMgr.PInn1(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y1B = kslMgr.POut1(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x2B = kslMgr.PInn2(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y2B = kslMgr.POut2(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x3B = kslMgr.PInn3(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y3B = kslMgr.POut3(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x4B = kslMgr.PInn4(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y4B = kslMgr.POut4(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x5B = kslMgr.PInn5(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y5B = kslMgr.POut5(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.x6B = kslMgr.PInn6(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                        lllt.y6B = kslMgr.POut6(kslMgr.LRef2(kslMgr.LRef(lllt.tankId - 1) - 1) - 1)
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Density tables follow the same A/B pattern but are reached through DRef instead of LRef. The
    ''' array family is chosen by DEType, indexed here by tankId - 1: 2 selects R and 1 selects P,
    ''' the same mapping storeDensityLinTabs uses, and any other type leaves ldlt unchanged.
    ''' </summary>
    Public Sub readLevelDensityLinTab(ldlt As LDLT)
        Try
            If kslMgr.getNoOfTanks > 0 Then
                Select Case kslMgr.DEType(ldlt.tankId - 1)
                    Case 2
                        ldlt.x1A = kslMgr.RInn1(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y1A = kslMgr.ROut1(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x2A = kslMgr.RInn2(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y2A = kslMgr.ROut2(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x3A = kslMgr.RInn3(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y3A = kslMgr.ROut3(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x4A = kslMgr.RInn4(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y4A = kslMgr.ROut4(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x5A = kslMgr.RInn5(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y5A = kslMgr.ROut5(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x6A = kslMgr.RInn6(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y6A = kslMgr.ROut6(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x1B = kslMgr.RInn1(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y1B = kslMgr.ROut1(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x2B = kslMgr.RInn2(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y2B = kslMgr.ROut2(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x3B = kslMgr.RInn3(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y3B = kslMgr.ROut3(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x4B = kslMgr.RInn4(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y4B = kslMgr.ROut4(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x5B = kslMgr.RInn5(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y5B = kslMgr.ROut5(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x6B = kslMgr.RInn6(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y6B = kslMgr.ROut6(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                    Case 1
                        ldlt.x1A = kslMgr.PInn1(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y1A = kslMgr.POut1(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x2A = kslMgr.PInn2(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y2A = kslMgr.POut2(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x3A = kslMgr.PInn3(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y3A = kslMgr.POut3(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x4A = kslMgr.PInn4(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y4A = kslMgr.POut4(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x5A = kslMgr.PInn5(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y5A = kslMgr.POut5(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x6A = kslMgr.PInn6(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y6A = kslMgr.POut6(kslMgr.LRef1(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x1B = kslMgr.PInn1(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y1B = kslMgr.POut1(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x2B = kslMgr.PInn2(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y2B = kslMgr.POut2(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x3B = kslMgr.PInn3(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y3B = kslMgr.POut3(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x4B = kslMgr.PInn4(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y4B = kslMgr.POut4(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x5B = kslMgr.PInn5(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y5B = kslMgr.POut5(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.x6B = kslMgr.PInn6(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                        ldlt.y6B = kslMgr.POut6(kslMgr.LRef2(kslMgr.DRef(ldlt.tankId - 1) - 1) - 1)
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' A draft has a single sensor, reached through draftId, DDRRef and DRRef, each 1-based. DRType
    ''' 1 reads the R tables and 2 the P tables, matching storeDraftLinTab, and nothing is read when
    ''' kslMgr reports no drafts.
    ''' </summary>
    Public Sub readLevelDraftLinTab(ldrlt As LDRLT)
        Try
            If kslMgr.getNoOfDrafts > 0 Then
                Select Case kslMgr.DRType(ldrlt.draftId - 1)
                    Case 1

                        ldrlt.x1 = kslMgr.RInn1(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y1 = kslMgr.ROut1(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x2 = kslMgr.RInn2(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y2 = kslMgr.ROut2(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x3 = kslMgr.RInn3(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y3 = kslMgr.ROut3(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x4 = kslMgr.RInn4(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y4 = kslMgr.ROut4(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x5 = kslMgr.RInn5(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y5 = kslMgr.ROut5(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x6 = kslMgr.RInn6(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y6 = kslMgr.ROut6(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                    Case 2
                        ldrlt.x1 = kslMgr.PInn1(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y1 = kslMgr.POut1(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x2 = kslMgr.PInn2(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y2 = kslMgr.POut2(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x3 = kslMgr.PInn3(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y3 = kslMgr.POut3(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x4 = kslMgr.PInn4(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y4 = kslMgr.POut4(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x5 = kslMgr.PInn5(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y5 = kslMgr.POut5(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.x6 = kslMgr.PInn6(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                        ldrlt.y6 = kslMgr.POut6(kslMgr.DRRef(kslMgr.DDRRef(ldrlt.draftId - 1) - 1) - 1)
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Draft limits and positions are read straight at draftId - 1. The sensor gain, offset and raw
    ''' input follow the same DDRRef and DRRef chain and the same DRType choice as
    ''' readLevelDraftLinTab.
    ''' </summary>
    Public Sub readLevelDraftSettingsData(ldtd As LDTD)
        Try
            If kslMgr.getNoOfDrafts > 0 Then
                ldtd.draftCode = kslMgr.DraftCode(ldtd.draftId - 1)

                ldtd.maxLevel = kslMgr.DRMax(ldtd.draftId - 1)
                ldtd.highLevel = kslMgr.DRHLevel(ldtd.draftId - 1)
                ldtd.marksAP_LCF = kslMgr.DRAP_LCF(ldtd.draftId - 1)
                ldtd.marksCL_TCF = kslMgr.DRCL_TCF(ldtd.draftId - 1)
                ldtd.draftAP_MP = kslMgr.DRAP_MP(ldtd.draftId - 1)
                ldtd.draftCL_MP = kslMgr.DRCL_MP(ldtd.draftId - 1)
                Select Case kslMgr.DRType(ldtd.draftId - 1)
                    Case 1
                        ldtd.sensorGain = kslMgr.RGain(kslMgr.DRRef(kslMgr.DDRRef(ldtd.draftId - 1) - 1) - 1)
                        ldtd.sensorOffset = kslMgr.ROffset(kslMgr.DRRef(kslMgr.DDRRef(ldtd.draftId - 1) - 1) - 1)
                        ldtd.rawData = kslMgr.RSensorInput(kslMgr.DRRef(kslMgr.DDRRef(ldtd.draftId - 1) - 1) - 1)
                    Case 2
                        ldtd.sensorGain = kslMgr.PGain(kslMgr.DRRef(kslMgr.DDRRef(ldtd.draftId - 1) - 1) - 1)
                        ldtd.sensorOffset = kslMgr.POffset(kslMgr.DRRef(kslMgr.DDRRef(ldtd.draftId - 1) - 1) - 1)
                        ldtd.rawData = kslMgr.PSensorInput(kslMgr.DRRef(kslMgr.DDRRef(ldtd.draftId - 1) - 1) - 1)
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub



    ''' <summary>
    ''' progress = Int(Int(TimeRun / 60000) / timeSet * 100); for example, 1,800,000 ms is 30 whole
    ''' minutes, and with timeSet 60 progress is 50. A timeSet of 0 gives -1 instead of a division.
    ''' TimeRun is indexed by the tcmId read back from the row, so an id beyond the arrays throws
    ''' and is only logged.
    ''' </summary>
    Public Sub readTcmLiveData(tld As TLD)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select tcmId, timeSet from actTcmStatus  where tcmId=" & tld.tcmId
            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                tld.tcmId = reader.Item("tcmId")
                tld.timeSet = reader.Item("timeSet")
                If reader.Item("timeSet") <> 0 Then
                    tld.progress = Int((Int(TimeRun(tld.tcmId) / 60000.0) / reader.Item("timeSet")) * 100)
                Else
                    tld.progress = -1
                End If
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Resets every machine to idle by clearing in-memory angle and run time, clearing isRunning,
    ''' isSet and timeBegin in all rows, then reloading IsRunning and CurrentAngle. With IsRunning
    ''' back at 0 and TimeRun at 0, the worker's next detected start restarts TimeStart and writes a
    ''' fresh timeBegin.
    ''' </summary>
    Public Sub initTcmData()
        Try
            Dim i As Integer

            For i = 1 To NofTCM
                CurrentAngle(i) = 0
                TimeRun(i) = 0
            Next

            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            Dim strTime As String = ""
            ' With no WHERE clause, every row in actTcmStatus is reset. strTime is empty, so
            ' timeBegin becomes an empty string.
            Dim strCmd As String = "UPDATE actTcmStatus Set isRunning=0, isSet=0, timeBegin='" & strTime & "'"
            mycommand.CommandText = strCmd
            mycommand.ExecuteScalar()
            mycommand.Dispose()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select tcmId, isRunning, angleMin from actTcmStatus"
            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                ' After the UPDATE, isRunning reads 0 for every row. angleMin becomes the starting
                ' point of the sweep estimate in readTcmSubscriptionData.
                IsRunning(reader.Item("tcmId")) = reader.Item("isRunning")
                CurrentAngle(reader.Item("tcmId")) = reader.Item("angleMin")
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
            Debug.Print("Error: " & ex.ToString())
        End Try
    End Sub


    Public Function getData() As String
        Return _data
    End Function

    Public Sub setPlcData(ByVal data As Integer)
        _plcData = data
    End Sub

    ''' <summary>
    ''' Returns two integers per machine in tcmId order: index 2i-2 is the value readers use as rpm
    ''' and 2i-1 the value used as average rpm (step_pitch in readTcmSubscriptionData); tcmId 3 uses
    ''' indexes 4 and 5. Machines flagged offline get both slots replaced, and without a
    ''' modbusManager the list is built only from the offline values.
    ''' </summary>
    Public Function getPlcData() As List(Of Integer)
        Dim oCol As New List(Of Integer)
        Dim i As Integer
        Dim co As Integer
        Try
            If modbusManager IsNot Nothing Then
                oCol = modbusManager.getPlcData()
                co = NofTCM
                For i = 1 To co
                    If OfflineTCM(i) = 1 Then
                        ' This skips machines whose pair lies beyond the end of the PLC list,
                        ' which leaves those PLC values as they were.
                        If oCol.Count >= (2 * i) Then
                            oCol(2 * i - 2) = OfflineRpm(i)
                            oCol(2 * i - 1) = OfflineRpmAvg(i)
                        End If
                    End If
                Next
            Else
                co = NofTCM
                For i = 1 To co
                    oCol.Add(OfflineRpm(i))
                    oCol.Add(OfflineRpmAvg(i))
                Next

            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
            Debug.Print("Error. Could not get data from plc.")
        End Try
        Return oCol
    End Function

    ''' <summary>
    ''' Reads 19 registers starting at SetupStartAddress, using the same busy-flag handshake as the
    ''' setup reads. If the flag is never taken, an empty list is returned.
    ''' </summary>
    Public Function getSmPlcData() As List(Of Integer)
        Dim oCol As New List(Of Integer)
        Dim i As Integer

        Try
            For i = 1 To 10
                If smPLCMgr.TakeBusy() Then
                    smPLCMgr.StartAdd = smPLCMgr.SetupStartAddress
                    smPLCMgr.NofRegs = 19
                    If smPLCMgr IsNot Nothing Then
                        oCol = smPLCMgr.getPlcData()

                    End If
                    Exit For
                Else
                    Thread.Sleep(500)
                End If


            Next
        Catch ex As Exception
            Debug.Print(ex.ToString())
            Debug.Print("Error. Could not get data from smplc.")
        End Try
        If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        Return oCol
    End Function


    ''' <summary>
    ''' Fills ship dimensions and counts from kslMgr, then takes the order number as the text
    ''' between "conf" and ".ksl" in the configuration file name. Example: ...\conf1234.ksl becomes
    ''' "conf1234.ksl", then Mid(…, 5, 9 - 5) gives "1234". If either marker is missing, InStr
    ''' returns 0, Mid rejects the start or length, and lshd comes back without orderNrKsa.
    ''' </summary>
    Public Function readLevelShipData() As LSHD
        Dim lshd As New LSHD
        Try
            kslMgr.FillShipData()
            lshd.nOfTanks = kslMgr.getNoOfTanks
            lshd.nOfDrafts = kslMgr.getNoOfDrafts

            lshd.breadth = kslMgr.ShipBreadth
            lshd.length = kslMgr.ShipLength
            lshd.name = kslMgr.ShipName
            lshd.hullNumber = kslMgr.HullNumber
            lshd.vesselType = 0
            Dim strFileName As String = kslMgr.getKSLFileName
            strFileName = Mid(strFileName, InStr(1, strFileName, "conf"))
            strFileName = Mid(strFileName, 5, InStr(1, strFileName, ".ksl") - 5)
            lshd.orderNrKsa = strFileName
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        Return lshd
    End Function

    Public Function readLevelAlarmList() As String
        Dim str As String = ""
        Try
            str = kslMgr.GetAlarmList()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return str
    End Function

    Public Function readLevelSeaWaterDensity() As SWD
        Dim swd As New SWD
        Try
            kslMgr.FillShipData()
            swd.SWDensity = kslMgr.SWDens
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        Return swd
    End Function

    ''' <summary>
    ''' Returns 1 after kslMgr.Save succeeds and 0 if it throws. Declared without As, so the result
    ''' is an Object holding that Integer.
    ''' </summary>
    Public Function saveLevelConfiguration()
        Try
            kslMgr.Save()
        Catch ex As Exception
            Debug.Print(ex.ToString())
            Return 0
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Returns 1 even when AcceptSensors throws; the failure is only logged.
    ''' </summary>
    Public Function AcceptLevelSensors()
        Try
            kslMgr.AcceptSensors()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' As with AcceptLevelSensors, the result is 1 whether or not the manager call threw.
    ''' </summary>
    Public Function AlarmAccept(ByVal tanknr As Int16)
        Try
            kslMgr.AlarmAccept(tanknr)
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' This and the storeLevel… functions below return their argument unchanged, so callers get
    ''' back what they sent whether or not the manager call succeeded; errors are only logged.
    ''' </summary>
    Public Function storeLevelSeaWaterDensity(swd As SWD)
        Try
            kslMgr.SWDens = swd.SWDensity
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return swd
    End Function


    ''' <summary>
    ''' A tankId of 0 or below is ignored. Valid ids are passed to kslMgr 1-based, without the - 1
    ''' the read methods apply; the other tank and draft setters below follow the same rule.
    ''' </summary>
    Public Function storeLevelLevelAlarm(sla As SLA)
        Try
            If sla.tankId > 0 Then
                kslMgr.SetLevelAlarm(sla.tankId, sla.HA, sla.LA)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sla
    End Function

    Public Function storeLevelLevelAlarmPct(slap As SLAP)
        Try
            If slap.tankId > 0 Then
                kslMgr.SetLevelAlarmPct(slap.tankId, slap.HAP, slap.LAP)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return slap
    End Function

    Public Function storeLevelDensity(sdv As SDV)
        Try
            If sdv.tankId > 0 Then
                kslMgr.SetDensity(sdv.tankId, sdv.density)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdv
    End Function


    Public Function storeLevelDraftCF(sdrcf As SDRCF)
        Try
            If sdrcf.draftId > 0 Then
                kslMgr.SetDraftCF(sdrcf.draftId, sdrcf.AP_LCF, sdrcf.CL_TCF)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdrcf
    End Function

    Public Function storeLevelTankCF(stcf As STCF)
        Try
            If stcf.tankId > 0 Then
                kslMgr.SetTankCF(stcf.tankId, stcf.AP_LCF, stcf.CL_TCF)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return stcf
    End Function


    Public Function storeLevelLevelMechOffs(slmo As SLMO)
        Try
            If slmo.tankId > 0 Then
                kslMgr.SetLevelMechOffs(slmo.tankId, slmo.mechoff1, slmo.mechoff2)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return slmo
    End Function

    Public Function storeLevelDraftMP(sdrmp As SDRMP)
        Try
            If sdrmp.draftId > 0 Then
                kslMgr.SetDraftMP(sdrmp.draftId, sdrmp.AP_MP, sdrmp.CL_MP)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdrmp
    End Function

    Public Function storeLevelLevelMP(slmp As SLMP)
        Try
            If slmp.tankId > 0 Then
                kslMgr.SetLevelMP(slmp.tankId, slmp.AP_MP, slmp.CL_MP)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return slmp
    End Function


    Public Function storeLevelDraftMechOffs(sdrmo As SDRMO)
        Try
            If sdrmo.draftId > 0 Then
                kslMgr.SetDraftMechOffs(sdrmo.draftId, sdrmo.mechoff)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdrmo
    End Function

    Public Function storeLevelDensityMechOffs(sdmo As SDMO)
        Try
            If sdmo.tankId > 0 Then
                kslMgr.SetDensityMechOffs(sdmo.tankId, sdmo.mechoff1, sdmo.mechoff2)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdmo
    End Function

    ''' <summary>
    ''' The string argument selects the sensor family by LType parity: odd types send LRW, even
    ''' types send LPW, and types outside 1 to 8 write nothing.
    ''' </summary>
    Public Function storeLevelLevelRawInput(slw As SLW)
        Try
            If slw.tankId > 0 Then
                Select Case kslMgr.LType(slw.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLevelandDensityRawInputs(slw.tankId, slw.rawInput1, slw.rawInput2, "LRW")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLevelandDensityRawInputs(slw.tankId, slw.rawInput1, slw.rawInput2, "LPW")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return slw
    End Function

    ''' <summary>
    ''' The same parity rule applies, using DEType at tankId - 1 to choose between DRW and DPW.
    ''' </summary>
    Public Function storeLevelDensityRawInput(sdw As SDW)
        Try
            If sdw.tankId > 0 Then
                Select Case kslMgr.DEType(sdw.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLevelandDensityRawInputs(sdw.tankId, sdw.rawInput1, sdw.rawInput2, "DRW")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLevelandDensityRawInputs(sdw.tankId, sdw.rawInput1, sdw.rawInput2, "DPW")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdw
    End Function


    ''' <summary>
    ''' A draft has one raw input, tagged DRRW or DRPW by DRType parity.
    ''' </summary>
    Public Function storeLevelDraftRawInput(sdrw As SDRW)
        Try
            If sdrw.draftId > 0 Then
                Select Case kslMgr.DRType(sdrw.draftId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetDraftRawInput(sdrw.draftId, sdrw.rawInput, "DRRW")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetDraftRawInput(sdrw.draftId, sdrw.rawInput, "DRPW")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdrw
    End Function


    ''' <summary>
    ''' Uses the same parity rule as storeLevelLevelRawInput, sending the two offsets as LRF or LPF.
    ''' </summary>
    Public Function storeLevelLevelOffset(slf As SLF)
        Try
            If slf.tankId > 0 Then
                Select Case kslMgr.LType(slf.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLevelandDensityOffsets(slf.tankId, slf.offset1, slf.offset2, "LRF")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLevelandDensityOffsets(slf.tankId, slf.offset1, slf.offset2, "LPF")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return slf
    End Function

    ''' <summary>
    ''' Density offsets are tagged DRF or DPF, chosen by DEType parity.
    ''' </summary>
    Public Function storeLevelDensityOffset(sdf As SDF)
        Try
            If sdf.tankId > 0 Then
                Select Case kslMgr.DEType(sdf.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLevelandDensityOffsets(sdf.tankId, sdf.offset1, sdf.offset2, "DRF")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLevelandDensityOffsets(sdf.tankId, sdf.offset1, sdf.offset2, "DPF")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdf
    End Function

    Public Function storeLevelDraftOffset(sdrf As SDRF)
        Try
            If sdrf.draftId > 0 Then
                Select Case kslMgr.DRType(sdrf.draftId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetDraftOffset(sdrf.draftId, sdrf.offset, "DRRF")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetDraftOffset(sdrf.draftId, sdrf.offset, "DRPF")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdrf
    End Function


    ''' <summary>
    ''' Uses the same parity rule, sending the two gains as LRG or LPG.
    ''' </summary>
    Public Function storeLevelLevelGain(slg As SLG)
        Try
            If slg.tankId > 0 Then
                Select Case kslMgr.LType(slg.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLevelandDensityGains(slg.tankId, slg.gain1, slg.gain2, "LRG")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLevelandDensityGains(slg.tankId, slg.gain1, slg.gain2, "LPG")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return slg
    End Function

    ''' <summary>
    ''' Density gains are tagged DRG or DPG, chosen by DEType parity.
    ''' </summary>
    Public Function storeLevelDensityGain(sdg As SDG)
        Try
            If sdg.tankId > 0 Then
                Select Case kslMgr.DEType(sdg.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLevelandDensityGains(sdg.tankId, sdg.gain1, sdg.gain2, "DRG")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLevelandDensityGains(sdg.tankId, sdg.gain1, sdg.gain2, "DPG")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdg
    End Function

    Public Function storeLevelDraftGain(sdrg As SDRG)
        Try
            If sdrg.draftId > 0 Then
                Select Case kslMgr.DRType(sdrg.draftId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetDraftGain(sdrg.draftId, sdrg.gain, "DRRG")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetDraftGain(sdrg.draftId, sdrg.gain, "DRPG")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return sdrg
    End Function

    ''' <summary>
    ''' Packs the two six-point tables into 12-element arrays, with slots 0–5 holding points 1–6 of
    ''' sensor A and slots 6–11 those of sensor B, matching the A/B fields readLevelLevelLinTab
    ''' fills. Odd LType sends LR, even sends LP, and other types write nothing.
    ''' </summary>
    Public Function storeLevelLinTabs(lllt As LLLT)
        Try
            If lllt.tankId > 0 Then
                ' Dim x(11) declares an upper bound, so each array has 12 elements, indexed 0 to
                ' 11.
                Dim x(11), y(11) As Single

                x(0) = lllt.x1A
                x(1) = lllt.x2A
                x(2) = lllt.x3A
                x(3) = lllt.x4A
                x(4) = lllt.x5A
                x(5) = lllt.x6A
                x(6) = lllt.x1B
                x(7) = lllt.x2B
                x(8) = lllt.x3B
                x(9) = lllt.x4B
                x(10) = lllt.x5B
                x(11) = lllt.x6B

                y(0) = lllt.y1A
                y(1) = lllt.y2A
                y(2) = lllt.y3A
                y(3) = lllt.y4A
                y(4) = lllt.y5A
                y(5) = lllt.y6A
                y(6) = lllt.y1B
                y(7) = lllt.y2B
                y(8) = lllt.y3B
                y(9) = lllt.y4B
                y(10) = lllt.y5B
                y(11) = lllt.y6B

                Select Case kslMgr.LType(lllt.tankId - 1)
                    Case 1, 3, 5, 7
                        Call kslMgr.SetLinTabs(lllt.tankId, x, y, "LR")
                    Case 2, 4, 6, 8
                        Call kslMgr.SetLinTabs(lllt.tankId, x, y, "LP")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return lllt
    End Function

    ''' <summary>
    ''' Uses the same packing as storeLevelLinTabs. DEType 2 sends DR and 1 sends DP, matching
    ''' readLevelDensityLinTab, and other types write nothing.
    ''' </summary>
    Public Function storeDensityLinTabs(ldlt As LDLT)
        Try
            If ldlt.tankId > 0 Then
                Dim x(11), y(11) As Single

                x(0) = ldlt.x1A
                x(1) = ldlt.x2A
                x(2) = ldlt.x3A
                x(3) = ldlt.x4A
                x(4) = ldlt.x5A
                x(5) = ldlt.x6A
                x(6) = ldlt.x1B
                x(7) = ldlt.x2B
                x(8) = ldlt.x3B
                x(9) = ldlt.x4B
                x(10) = ldlt.x5B
                x(11) = ldlt.x6B

                y(0) = ldlt.y1A
                y(1) = ldlt.y2A
                y(2) = ldlt.y3A
                y(3) = ldlt.y4A
                y(4) = ldlt.y5A
                y(5) = ldlt.y6A
                y(6) = ldlt.y1B
                y(7) = ldlt.y2B
                y(8) = ldlt.y3B
                y(9) = ldlt.y4B
                y(10) = ldlt.y5B
                y(11) = ldlt.y6B

                Select Case kslMgr.DEType(ldlt.tankId - 1)
                    Case 2
                        Call kslMgr.SetLinTabs(ldlt.tankId, x, y, "DR")
                    Case 1
                        Call kslMgr.SetLinTabs(ldlt.tankId, x, y, "DP")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return ldlt
    End Function

    ''' <summary>
    ''' A draft has one table, so only slots 0–5 are filled and slots 6–11 stay 0 in the 12-element
    ''' arrays passed to SetLinTabs. DRType 1 sends DRR and 2 sends DRP.
    ''' </summary>
    Public Function storeDraftLinTab(ldrlt As LDRLT)
        Try
            If ldrlt.draftId > 0 Then
                Dim x(11), y(11) As Single

                x(0) = ldrlt.x1
                x(1) = ldrlt.x2
                x(2) = ldrlt.x3
                x(3) = ldrlt.x4
                x(4) = ldrlt.x5
                x(5) = ldrlt.x6

                y(0) = ldrlt.y1
                y(1) = ldrlt.y2
                y(2) = ldrlt.y3
                y(3) = ldrlt.y4
                y(4) = ldrlt.y5
                y(5) = ldrlt.y6

                Select Case kslMgr.DRType(ldrlt.draftId - 1)
                    Case 1
                        Call kslMgr.SetLinTabs(ldrlt.draftId, x, y, "DRR")
                    Case 2
                        Call kslMgr.SetLinTabs(ldrlt.draftId, x, y, "DRP")
                End Select
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return ldrlt
    End Function

    ''' <summary>
    ''' Writes a single value to a single register, and a registerId of 0 or below is ignored.
    ''' </summary>
    Public Function storeSmPlcData(smv1 As SMV1)
        Try
            If smv1.registerId > 0 Then
                smPLCMgr.WritePlcRegister(smv1.registerId, smv1.value)
            End If
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return smv1
    End Function

    ''' <summary>
    ''' Encodes the valve settings in the 16-value order readSmValveSetupData decodes, pads them
    ''' with zeros to a full block, and writes the block at ValveSetupStart + (Id - 1) *
    ''' ValveSetupBlockSize. Ids outside 1 to NofValves are ignored, and smsv is returned either
    ''' way.
    ''' </summary>
    Public Function storeSmValveSetupData(ByVal smsv As SMSV)

        If smPLCMgr.ValveSetupStart > -1 AndAlso smsv.Id >= 1 AndAlso smsv.Id <= smPLCMgr.NofValves Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try
                oCol.Add(smsv.Id)
                oCol.Add(smsv.Type)
                oCol.Add(smsv.subType)
                oCol.Add(smsv.errorTimeout)
                oCol.Add(smsv.settlingTimeOpen)
                oCol.Add(smsv.settlingTimeClose)
                oCol.Add(smsv.gain)
                oCol.Add(smsv.offset)
                oCol.Add(smsv.openTime)
                oCol.Add(smsv.closeTime)
                oCol.Add(smsv.lsOpenHwAddr)
                oCol.Add(smsv.lsCloseHwAddr)
                oCol.Add(smsv.getPositionHwAddr)
                oCol.Add(smsv.solOpenHwAddr)
                oCol.Add(smsv.solCloseHwAddr)
                oCol.Add(smsv.setPositionHwAddr)
                ' Padding example: with ValveSetupBlockSize 20, i runs 17 To 20 and adds four
                ' zeros, so every register of the block is written. With a block size of 16 or
                ' less, nothing is added.
                For i = oCol.Count + 1 To smPLCMgr.ValveSetupBlockSize
                    oCol.Add(0)
                Next
                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.ValveSetupStart + (smsv.Id - 1) * smPLCMgr.ValveSetupBlockSize
                        smPLCMgr.NofRegs = smPLCMgr.ValveSetupBlockSize
                        If smPLCMgr IsNot Nothing Then
                            smPLCMgr.SetPlcData(oCol)
                            ' The cache, which readAllValvesSetupData returns, is updated only
                            ' after SetPlcData returns without throwing, so a failed write keeps
                            ' the previously cached setup.
                            smPLCMgr.ValvesSetupCache(smsv.Id) = smsv
                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        End If
        Return smsv
    End Function


    ''' <summary>
    ''' Pump counterpart of storeSmValveSetupData: 21 values in the order readSmPumpSetupData reads
    ''' them, zero-padded to PumpSetupBlockSize, written at PumpSetupStart + (Id - 1) *
    ''' PumpSetupBlockSize and cached in PumpsSetupCache(Id).
    ''' </summary>
    Public Function storeSmPumpSetupData(ByVal smsp As SMSP)

        If smPLCMgr.PumpSetupStart > -1 AndAlso smsp.Id >= 1 AndAlso smsp.Id <= smPLCMgr.NofPumps Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try
                oCol.Add(smsp.Id)
                oCol.Add(smsp.Type)
                oCol.Add(smsp.subType)
                oCol.Add(smsp.errorTimeout)
                oCol.Add(smsp.gainGeneral)
                oCol.Add(smsp.offsetGeneral)
                oCol.Add(smsp.emeStopHwAddr)
                oCol.Add(smsp.setRevsHwAddr)
                oCol.Add(smsp.increaseHwAddr)
                oCol.Add(smsp.decreaseHwAddr)
                oCol.Add(smsp.getRevsHwAddr)
                oCol.Add(smsp.localRemHwAddr)
                oCol.Add(smsp.startHwAddr)
                oCol.Add(smsp.stopHwAddr)
                oCol.Add(smsp.getPressOutlHwAddr)
                oCol.Add(smsp.getPressInlHwAddr)
                oCol.Add(smsp.PIDGain)
                oCol.Add(smsp.PIDIntegration)
                oCol.Add(smsp.PIDDerivation)
                oCol.Add(smsp.startedHwAddr)
                oCol.Add(smsp.stoppedHwAddr)
                For i = oCol.Count + 1 To smPLCMgr.PumpSetupBlockSize
                    oCol.Add(0)
                Next
                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.PumpSetupStart + (smsp.Id - 1) * smPLCMgr.PumpSetupBlockSize
                        smPLCMgr.NofRegs = smPLCMgr.PumpSetupBlockSize
                        If smPLCMgr IsNot Nothing Then
                            smPLCMgr.SetPlcData(oCol)
                            smPLCMgr.PumpsSetupCache(smsp.Id) = smsp
                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        End If
        Return smsp
    End Function


    ''' <summary>
    ''' Sends two single-register writes, each with its own busy-flag handshake: the command goes to
    ''' ValvesCommandStart + id - 1 and the position setpoint to ValvesSetPosStart + id - 1, so id 4
    ''' with a start of 200 writes register 203. Each write is skipped when its start address is
    ''' negative.
    ''' </summary>
    Public Function storeSmValveRuntimeData(ByVal smrv As SMRV)
        'PLC commands
        If smPLCMgr.ValvesCommandStart > -1 AndAlso smrv.id >= 1 AndAlso smrv.id <= smPLCMgr.NofValves Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try
                oCol.Add(smrv.command)
                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.ValvesCommandStart + smrv.id - 1
                        smPLCMgr.NofRegs = 1
                        If smPLCMgr IsNot Nothing Then
                            smPLCMgr.SetPlcData(oCol)
                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        End If

        If smPLCMgr.ValvesSetPosStart > -1 AndAlso smrv.id >= 1 AndAlso smrv.id <= smPLCMgr.NofValves Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try
                oCol.Add(smrv.setPos)

                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.ValvesSetPosStart + smrv.id - 1
                        smPLCMgr.NofRegs = 1
                        If smPLCMgr IsNot Nothing Then
                            smPLCMgr.SetPlcData(oCol)
                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        End If
        Return smrv
    End Function


    ''' <summary>
    ''' Pump counterpart of storeSmValveRuntimeData, writing the command at PumpsCommandStart + Id -
    ''' 1 and the setpoint at PumpsSetpointStart + Id - 1.
    ''' </summary>
    Public Function storeSmPumpRuntimeData(ByVal smrp As SMRP)
        'PLC commands
        If smPLCMgr.PumpsCommandStart > -1 AndAlso smrp.Id >= 1 AndAlso smrp.Id <= smPLCMgr.NofPumps Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try
                oCol.Add(smrp.command)
                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.PumpsCommandStart + smrp.Id - 1
                        smPLCMgr.NofRegs = 1
                        If smPLCMgr IsNot Nothing Then
                            smPLCMgr.SetPlcData(oCol)
                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        End If

        If smPLCMgr.PumpsSetpointStart > -1 AndAlso smrp.Id >= 1 AndAlso smrp.Id <= smPLCMgr.NofPumps Then

            Dim oCol As New List(Of Integer)
            Dim i As Integer

            Try
                oCol.Add(smrp.setPoint)

                For i = 1 To 10
                    If smPLCMgr.TakeBusy() Then
                        smPLCMgr.StartAdd = smPLCMgr.PumpsSetpointStart + smrp.Id - 1
                        smPLCMgr.NofRegs = 1
                        If smPLCMgr IsNot Nothing Then
                            smPLCMgr.SetPlcData(oCol)
                        End If
                        Exit For
                    Else
                        Thread.Sleep(500)
                    End If
                Next


            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
            If i <= 10 Then smPLCMgr.Busy = 0 ' only a try that took the flag releases it
        End If

        Return smrp
    End Function

    ''' <summary>
    ''' Writes six values near 1010, 1020 … 1060 into six registers starting at 4899. Rnd returns a
    ''' number in [0, 1), so CInt(Rnd(1) * 10) adds 0 to 10 to each base value.
    ''' </summary>
    Public Function setSmPlcData()
        Dim oCol As New List(Of Integer)

        'levels
        oCol.Add(1010 + CInt(Rnd(1) * 10))
        oCol.Add(1020 + CInt(Rnd(1) * 10))
        oCol.Add(1030 + CInt(Rnd(1) * 10))
        oCol.Add(1040 + CInt(Rnd(1) * 10))
        oCol.Add(1050 + CInt(Rnd(1) * 10))
        oCol.Add(1060 + CInt(Rnd(1) * 10))

        smPLCMgr.NofRegs = 6
        smPLCMgr.StartAdd = 4899

        Try
            smPLCMgr.SetPlcData(oCol)
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Builds one KTD per tank, reading at index i = tankId - 1. An exception midway returns the
    ''' tanks collected so far.
    ''' </summary>
    Public Function readKslTankData() As List(Of KTD)
        Dim oKTD As New List(Of KTD)

        Try
            For i = 0 To kslMgr.getNoOfTanks - 1
                Dim kd As New KTD

                kd.TankCode = kslMgr.TankCode(i)
                kd.TName = kslMgr.TName(i)
                kd.UllageCorr = kslMgr.UllageCorr(i)
                kd.InnageCorr = kslMgr.InnageCorr(i)
                kd.Volume = kslMgr.Volume(i)
                kd.VOStatus = kslMgr.VOStatus(i)
                kd.MeanTemp = kslMgr.MeanTemp(i)
                kd.MTStatus = kslMgr.MTStatus(i)
                kd.Density = kslMgr.Density(i)
                kd.DEStatus = kslMgr.DEStatus(i)
                kd.Pressure = kslMgr.Pressure(i)
                kd.PRStatus = kslMgr.PRStatus(i)

                oKTD.Add(kd)
            Next

        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        Return oKTD
    End Function


    ''' <summary>
    ''' Starts from a copy of the whole cache, then, for each Nothing slot among indexes 0 to
    ''' NofValves, removes one Nothing from the copy. List.Remove deletes the first match, so the
    ''' stored setups stay in cache order.
    ''' </summary>
    Public Function readAllValvesSetupData() As List(Of SMSV)
        Dim osmsv As New List(Of SMSV)
        Try
            osmsv = smPLCMgr.ValvesSetupCache.ToList
            For i = 0 To smPLCMgr.NofValves
                Dim smvs As New SMSV
                smvs = smPLCMgr.ValvesSetupCache(i)
                If smvs Is Nothing Then
                    osmsv.Remove(smvs)
                End If
            Next
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return osmsv
    End Function


    ''' <summary>
    ''' Same filtering as readAllValvesSetupData, over PumpsSetupCache indexes 0 to NofPumps.
    ''' </summary>
    Public Function readAllPumpsSetupData() As List(Of SMSP)
        Dim osmsp As New List(Of SMSP)
        Try
            osmsp = smPLCMgr.PumpsSetupCache.ToList
            For i = 0 To smPLCMgr.NofPumps
                Dim smps As New SMSP
                smps = smPLCMgr.PumpsSetupCache(i)
                If smps Is Nothing Then
                    osmsp.Remove(smps)
                End If
            Next
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return osmsp
    End Function

    ''' <summary>
    ''' Returns a snapshot of the arrays last filled by the worker's GetMoteData1 call, with moteId
    ''' = index + 1. The list is empty when EnableHDLCPPP is False.
    ''' </summary>
    Public Function readMoteData() As List(Of MRD)
        Dim mrd As New List(Of MRD)
        If EnableHDLCPPP = True Then
            Try
                For i = 0 To NumberOfMotes - 1
                    Dim m As New MRD
                    m.moteId = i + 1
                    m.moteMac = strMoteMac(i)
                    m.moteTemp = fMoteTemp(i)
                    m.moteAna1 = fMoteAna1(i)
                    m.moteAna2 = fMoteAna2(i)
                    m.moteAna3 = fMoteAna3(i)
                    m.moteAna4 = fMoteAna4(i)
                    m.moteAna5 = fMoteAna5(i)
                    mrd.Add(m)
                Next

            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try
        End If
        Return mrd
    End Function

    ''' <summary>
    ''' Returns mdo on success, and also when motes are disabled (in which case nothing is sent).
    ''' Returns Nothing when SetMoteDigOut1 reports 0 or throws.
    ''' </summary>
    Public Function storeMoteDigitalOutput(mdo As MDO)
        If EnableHDLCPPP = True Then
            Try
                ret = oMote.SetMoteDigOut1(mdo.moteMac, mdo.moteDigOutAdress, mdo.moteDigOutValue)
                If ret = 0 Then
                    Throw New System.Exception("An exception has occurred Calling oMote.SetMoteDigOut1")
                End If

            Catch ex As Exception
                Debug.Print(ex.ToString())
                Return Nothing
            End Try
        End If
        Return mdo
    End Function

    ''' <summary>
    ''' Same contract as storeMoteDigitalOutput: returns mcd on success or when motes are disabled,
    ''' and Nothing when Control1 reports 0 or throws.
    ''' </summary>
    Public Function storeMeshControl(mcd As MCD)
        If EnableHDLCPPP = True Then
            Try
                ret = oMote.Control1(mcd.Control)
                If ret = 0 Then
                    Throw New System.Exception("An exception has occurred Calling oMote.Control1")
                End If

            Catch ex As Exception
                Debug.Print(ex.ToString())
                Return Nothing
            End Try
        End If
        Return mcd
    End Function

    ''' <summary>
    ''' Builds one row per machine from actTcmStatus and the PLC list, and advances the sweep
    ''' estimate stored in CurrentAngle as a side effect. rpm comes from PLC slot 2·id-2 and
    ''' step_pitch from slot 2·id-1. cleaningTime is the length of one sweep, in the same units as
    ''' timeRun, computed as Int((angleMax - angleMin) / pitch / step_pitch * 1000).
    ''' </summary>
    Public Function readTcmSubscriptionData() As List(Of TSD)

        Dim oCol As New List(Of Integer)
        Try
            oCol = getPlcData()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try

        Dim tsdList As New List(Of TSD)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select tcmId, isRunning, timeBegin, timeSet, angleMax, angleMin, pitch, isSet, offlineTCM from actTcmStatus ORDER BY tcmId ASC"
            Dim reader = mycommand.ExecuteReader()
            While reader.Read()
                Dim tsd As New TSD
                Dim step_pitch As Integer = 0
                tsd.tcmId = reader.Item("tcmId")
                ' TimeRun is in milliseconds; dividing by 60000 and truncating gives whole
                ' minutes, so 125,000 ms becomes 2.
                tsd.timeRun = Int(TimeRun(tsd.tcmId) / 60000.0)
                tsd.isRunning = reader.Item("isRunning")
                ' If the PLC list is shorter than this machine's pair, rpm keeps its default
                ' value.
                If oCol.Count >= (2 * tsd.tcmId) Then
                    tsd.rpm = oCol(2 * tsd.tcmId - 2)
                End If
                tsd.timeBegin = reader.Item("timeBegin")
                tsd.isSet = reader.Item("isSet")
                tsd.timeSet = reader.Item("timeSet")
                tsd.offlineTCM = reader.Item("offlineTCM")
                If oCol.Count >= (2 * tsd.tcmId) Then
                    step_pitch = oCol(2 * tsd.tcmId - 1)
                End If
                ' Example: angleMax 120, angleMin 0, pitch 3 and step_pitch 20 give 120 / 3 / 20 *
                ' 1000 = 2000. A zero step_pitch or a span that is not positive gives -1. And
                ' evaluates both sides even when step_pitch is 0.
                If step_pitch <> 0 And (reader.Item("angleMax") - reader.Item("angleMin") > 0) Then
                    tsd.cleaningTime = Int((((reader.Item("angleMax") - reader.Item("angleMin")) / reader.Item("pitch")) / step_pitch) * 1000)
                Else
                    tsd.cleaningTime = -1
                End If
                ' At the start of a run, the estimate resets to angleMin, the beginning of the
                ' ascending half.
                If tsd.timeRun = 0 Then
                    CurrentAngle(tsd.tcmId) = reader.Item("angleMin")
                End If
                Dim tcr As Integer
                If tsd.cleaningTime > 0 Then
                    ' tcr is the angle travelled within the current sweep. With the values above
                    ' and timeRun 500, (500 Mod 2000) * 3 * 20 / 1000 = 30.
                    tcr = (((tsd.timeRun Mod tsd.cleaningTime) * reader.Item("pitch")) * step_pitch) / 1000
                End If
                ' The sign of CurrentAngle is the direction flag: zero or positive means ascending
                ' from angleMin, and negative means descending. At a sweep boundary (timeRun Mod
                ' cleaningTime = 0), the direction flips only when the estimate is past halfway,
                ' so a second call within the same minute does not flip it back.
                If CurrentAngle(tsd.TcmId) >= 0 Then
                    If tsd.cleaningTime > 0 Then
                        If (tsd.timeRun Mod tsd.cleaningTime) = 0 Then
                            If reader.Item("angleMax") - reader.Item("angleMin") > 0 Then
                                ' Ascending example: CurrentAngle 110, angleMin 0 and span 120
                                ' give 110 / 120 ≈ 0.92 > 0.5, so the estimate becomes -120, the
                                ' top of the descending half.
                                If (CurrentAngle(tsd.tcmId) - reader.Item("angleMin")) / (reader.Item("angleMax") - reader.Item("angleMin")) > 0.5 Then
                                    CurrentAngle(tsd.tcmId) = -reader.Item("angleMax")
                                End If
                            End If
                        Else
                            ' With the example values, timeRun 500 gives 0 + 30 = 30.
                            CurrentAngle(tsd.tcmId) = reader.Item("angleMin") + tcr
                        End If
                    End If
                Else
                    If tsd.cleaningTime > 0 Then
                        If (tsd.timeRun Mod tsd.cleaningTime) = 0 Then
                            If reader.Item("angleMax") - reader.Item("angleMin") > 0 Then
                                ' Descending example: CurrentAngle -20, angleMin 0 and span 120
                                ' give -20 / 120 ≈ -0.17 > -0.5, so the estimate returns to
                                ' angleMin and ascends again.
                                If (CurrentAngle(tsd.tcmId) + reader.Item("angleMin")) / (reader.Item("angleMax") - reader.Item("angleMin")) > -0.5 Then
                                    CurrentAngle(tsd.tcmId) = reader.Item("angleMin")
                                End If
                            End If
                        Else
                            ' The descending position is angleMax - tcr, stored negated; tcr 30
                            ' stores -(120 - 30) = -90.
                            CurrentAngle(tsd.tcmId) = -(reader.Item("angleMax") - tcr)
                        End If
                    End If
                End If
                ' A zero span pins the estimate at angleMax, whatever the branches above decided.
                If (reader.Item("angleMax") - reader.Item("angleMin")) = 0 Then
                    CurrentAngle(tsd.tcmId) = reader.Item("angleMax")
                End If
                ' Int rounds toward negative infinity, so during the descending half the reported
                ' angle is negative; -89.5 becomes -90.
                tsd.currentAngle = Int(CurrentAngle(tsd.tcmId))

                If reader.Item("timeSet") <> 0 Then
                    ' Example: timeRun 45 with timeSet 90 gives 50, and a timeSet of 0 gives -1.
                    tsd.progress = Int((tsd.timeRun / reader.Item("timeSet")) * 100)
                Else
                    tsd.progress = -1
                End If

                tsdList.Add(tsd)
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return tsdList
    End Function


    ''' <summary>
    ''' DraftCorrs positions 0 to 3 are read as aft, fwd, port and stbd. Positions at or beyond
    ''' getNoOfDrafts keep their default values.
    ''' </summary>
    Public Function readLevelDraftSubscriptionData() As LDSD
        Dim ldsd As New LDSD
        Try
            If kslMgr.getNoOfDrafts > 0 Then
                ldsd.aft = kslMgr.DraftCorrs(0)
            End If
            If kslMgr.getNoOfDrafts > 1 Then
                ldsd.fwd = kslMgr.DraftCorrs(1)
            End If
            If kslMgr.getNoOfDrafts > 2 Then
                ldsd.port = kslMgr.DraftCorrs(2)
            End If
            If kslMgr.getNoOfDrafts > 3 Then
                ldsd.stbd = kslMgr.DraftCorrs(3)
            End If
            ldsd.trim = kslMgr.TTrim
            ldsd.heel = kslMgr.HHeel

        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return ldsd
    End Function


    ''' <summary>
    ''' One row per tank, with tankId = i + 1. An LType above 4 reports ullage and any lower value
    ''' reports innage. Speed and LevelAlarm are read through LRef(i) - 1, the tank's level entry,
    ''' while the other values use i directly; speed is multiplied by 60.
    ''' </summary>
    Public Function readLevelTankSubscriptionData() As List(Of LTSD)
        Dim oLTSDList As New List(Of LTSD)
        Try
            For i = 0 To kslMgr.getNoOfTanks - 1
                Dim ltsd As New LTSD
                ltsd.tankId = i + 1
                If kslMgr.LType(i) > 4 Then
                    ltsd.level = kslMgr.UllageCorr(i)
                Else
                    ltsd.level = kslMgr.InnageCorr(i)
                End If
                ltsd.volume = kslMgr.Volume(i)
                ltsd.speed = kslMgr.Speed(kslMgr.LRef(i) - 1) * 60
                ltsd.meanTemp = kslMgr.MeanTemp(i)
                ltsd.levelAlarm = kslMgr.LevelAlarm(kslMgr.LRef(i) - 1)
                oLTSDList.Add(ltsd)
            Next

        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return oLTSDList
    End Function

    ''' <summary>
    ''' Valve ids run 1 To NofValves and are used unchanged as indexes into ValvesActPos and
    ''' ValvesStatus, not as id - 1.
    ''' </summary>
    Public Function readSmValveSubscriptionData() As List(Of SVSD)
        Dim osmvsd As New List(Of SVSD)
        Try
            For i = 1 To smPLCMgr.NofValves
                Dim smvsd As New SVSD
                smvsd.id = i
                smvsd.actualPos = smPLCMgr.ValvesActPos(i)
                smvsd.status = smPLCMgr.ValvesStatus(i)
                osmvsd.Add(smvsd)
            Next
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return osmvsd
    End Function

    ''' <summary>
    ''' Pump ids run 1 To NofPumps and index the pump arrays unchanged, as in the valve version.
    ''' </summary>
    Public Function readSmPumpSubscriptionData() As List(Of SPSD)
        Dim osmpsd As New List(Of SPSD)
        Try
            For i = 1 To smPLCMgr.NofPumps
                Dim smpsd As New SPSD
                smpsd.id = i
                smpsd.actualRevs = smPLCMgr.PumpsActualRevs(i)
                smpsd.actualOPres = smPLCMgr.PumpsActualOPres(i)
                smpsd.actualIPres = smPLCMgr.PumpsActualIPres(i)
                smpsd.status = smPLCMgr.PumpsStatus(i)
                osmpsd.Add(smpsd)
            Next
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return osmpsd
    End Function


    ''' <summary>
    ''' Pairs each actTcmStatus row with the PLC average in slot 2·id-1. cleaningTime uses the same
    ''' formula as readTcmSubscriptionData with rpmAvg as the divisor, so span 120, pitch 3 and
    ''' rpmAvg 20 give 2000. progress is Int(timeRun / timeSet * 100).
    ''' </summary>
    Public Function readReportData() As List(Of VRD)

        Dim oCol As New List(Of Integer)
        Try
            oCol = getPlcData()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try


        Dim vrdList As New List(Of VRD)
        Try
            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
            conn.Open()
            Dim mycommand = New SQLiteCommand(conn)
            mycommand.CommandText = "Select tcmId, timeBegin, angleMin, angleMax, timeSet, cargoAfter, cargoBefore, washMedia, pitch from actTcmStatus ORDER BY tcmId ASC"
            Dim reader = mycommand.ExecuteReader()

            While reader.Read()
                Dim vrd As New VRD
                vrd.tcmId = reader.Item("tcmId")
                vrd.timeRun = Int(TimeRun(vrd.tcmId) / 60000.0)
                If oCol.Count >= (2 * vrd.tcmId) Then
                    vrd.rpmAvg = oCol(2 * vrd.tcmId - 1)
                End If
                vrd.timeBegin = reader.Item("timeBegin")
                vrd.angleMin = reader.Item("angleMin")
                vrd.angleMax = reader.Item("angleMax")
                ' A numeric value used as a condition is True when it is non-zero, so a zero
                ' average gives -1 instead of a division; timeSet below is tested the same way.
                If vrd.rpmAvg Then
                    vrd.cleaningTime = Int((((vrd.angleMax - vrd.angleMin) / reader.Item("pitch")) / vrd.rpmAvg) * 1000)
                Else
                    vrd.cleaningTime = -1
                End If

                vrd.timeSet = reader.Item("timeSet")
                vrd.cargoAfter = reader.Item("cargoAfter")
                vrd.cargoBefore = reader.Item("cargoBefore")
                vrd.washMedia = reader.Item("washMedia")
                If vrd.timeSet Then
                    vrd.progress = Int(vrd.timeRun / vrd.timeSet * 100)
                Else
                    vrd.progress = -1
                End If

                vrdList.Add(vrd)
            End While
            mycommand.Dispose()
            reader.Close()
            conn.Close()
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
        Return vrdList
    End Function


    ''' <summary>
    ''' Added observers have Update called from the worker thread on every Notify pass.
    ''' </summary>
    Public Sub AddObserver(ByRef ob As Observer)
        SyncLock _observers
            Me._observers.Add(ob)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the first observer whose session id matches, and an unknown id removes nothing. Exit
    ''' For is required, because removing an item shifts later elements and shortens the list the
    ''' loop indexes, which would run past its end.
    ''' </summary>
    Public Sub RemoveObserver(ByRef sid As String)
        SyncLock _observers
            Dim ob As Observer
            For i = 1 To _observers.Count
                ob = _observers(i - 1)
                If ob IsNot Nothing Then
                    If (ob._session.SessionID = sid) Then
                        Me._observers.Remove(ob)
                        Exit For
                    End If
                End If
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs on the worker thread every _subsUpdateInterval. Because the lock is held through every
    ''' Update, AddObserver and RemoveObserver calls from other threads wait until all observers are
    ''' updated, and one slow observer delays the rest.
    ''' </summary>
    Public Sub Notify()
        SyncLock _observers
            Dim ob As Observer
            For i = 1 To _observers.Count
                ob = _observers(i - 1)
                If ob IsNot Nothing Then
                    ob.Update()
                End If
            Next
        End SyncLock
    End Sub

    '========================================================================================================
    Public Sub WorkThreadFunction()
        ' An endless loop that never exits, with each pass sleeping 500 ms. counter triggers the
        ' subscription work every _subsUpdateInterval; running detection runs on every pass, and
        ' the communication-status update runs about every 10 s.
        Dim counter As Integer
        Dim timeStampLast As DateTime = DateTime.Now
        Dim timeStampLastPLC As DateTime = DateTime.Now
        Dim waitTime As Integer = 500
        Dim i As Integer

        ' This initial sleep delays the first pass by one subscription interval.
        Thread.Sleep(_subsUpdateInterval)
        While True
            Thread.Sleep(waitTime)
            counter = counter + 1

            ' Example: an interval of 3000 with waitTime 500 triggers on every sixth pass. An
            ' interval of 3200 needs 7 passes, since intervals round up to the next multiple of
            ' 500.
            If counter * waitTime >= _subsUpdateInterval Then
                counter = 0
                timeStampLast = DateTime.Now
                Notify()

                If EnableHDLCPPP = True Then
                    Try
                        ' GetMoteData1 fills the seven mote arrays that readMoteData later copies
                        ' out. A return of 0 is turned into an exception so it gets logged.
                        ret = oMote.GetMoteData1(strMoteMac, fMoteTemp, fMoteAna1, fMoteAna2, fMoteAna3, fMoteAna4, fMoteAna5)
                        If ret = 0 Then
                            Throw New System.Exception("An exception has occurred Calling oMote.GetMoteData1")
                        End If
                    Catch ex As Exception
                        Debug.Print(ex.ToString())
                    End Try

                    Try
                        ' For each machine, looks for the mote whose MAC matches the one stored in
                        ' actTcmStatus. Exit For leaves j at the matching index, which is why j is
                        ' read after the loop. An empty or Nothing TcmMoteMAC never matches, so
                        ' that machine keeps its previous measurements.
                        For i = 1 To NofTCM
                            Dim bf As Boolean = False
                            Dim j As Integer
                            For j = 0 To UBound(strMoteMac)
                                Debug.Print(TcmMoteMAC(i))
                                Debug.Print(strMoteMac(j))
                                Debug.Print("")
                                If TcmMoteMAC(i) <> "" Then
                                    If TcmMoteMAC(i) = strMoteMac(j) Then
                                        bf = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If bf Then
                                ' These measurements feed the angle-based detection below, which
                                ' uses them only when AngleThreshold is above 0.
                                MeasAngle(i) = fMoteAna2(j)
                            End If
                            If bf Then
                                MeasPress(i) = fMoteAna1(j)
                            End If
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString())
                    End Try
                End If
            End If

            Try
                ' PLC mode: a machine counts as running while its PLC slot 2i-2 is above zero.
                If AngleThreshold = 0 Then
                    Dim oCol As New List(Of Integer)

                    If AngleThreshold = 0 Then
                        oCol = getPlcData()
                    End If
                    For i = 1 To NofTCM
                        If oCol.Count >= (2 * i) Then
                            If oCol(2 * i - 2) > 0 Then
                                Debug.Print("Is running from PlcData")
                                ' While running, each pass adds the milliseconds since the
                                ' previous pass to TimeRun and restarts the clock, so about 500 ms
                                ' is added per pass. A change to running only restarts the clock,
                                ' so time spent stopped is not counted.
                                If IsRunning(i) > 0 Then
                                    TimeDiff(i) = (DateTime.Now - TimeStart(i)).TotalMilliseconds
                                    TimeStart(i) = DateTime.Now
                                    TimeRun(i) = TimeRun(i) + TimeDiff(i)
                                Else
                                    IsRunning(i) = 1
                                    TimeStart(i) = DateTime.Now
                                    'zero time begin
                                    Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
                                    conn.Open()
                                    Dim mycommand = New SQLiteCommand(conn)
                                    Dim strCmd As String
                                    ' timeBegin is written only when no run time has accumulated
                                    ' yet, i.e. on the first start after initialisation or
                                    ' initTcmData. A restart after a pause keeps the original
                                    ' timeBegin.
                                    If TimeRun(i) = 0 Then
                                        Dim strTime As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                        strCmd = "UPDATE actTcmStatus Set isRunning=1, timeBegin='" & strTime & "' WHERE tcmid='" & i.ToString & "'"
                                    Else
                                        strCmd = "UPDATE actTcmStatus Set isRunning=1 WHERE tcmid='" & i.ToString & "'"
                                    End If
                                    mycommand.CommandText = strCmd
                                    mycommand.ExecuteScalar()
                                    mycommand.Dispose()
                                    conn.Close()
                                End If
                            Else
                                ' A change to stopped only clears the flag. TimeRun is kept, so a
                                ' later restart continues the same total.
                                If IsRunning(i) <> 0 Then
                                    IsRunning(i) = 0
                                    Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
                                    conn.Open()
                                    Dim mycommand = New SQLiteCommand(conn)
                                    Dim strTime As String = ""
                                    Dim strCmd As String = "UPDATE actTcmStatus Set isRunning=0 WHERE tcmid='" & i.ToString & "'"
                                    mycommand.CommandText = strCmd
                                    mycommand.ExecuteScalar()
                                    mycommand.Dispose()
                                    conn.Close()
                                End If
                            End If
                        End If
                    Next
                End If
                ' Angle mode: running is judged once every AnglePollTime rather than on every
                ' pass.
                If AngleThreshold > 0 Then
                    ' cnt has no initializer, and a VB local declared inside a loop keeps its
                    ' value between iterations, so it counts passes. With AnglePollTime 35000,
                    ' this block runs every 70 passes, about 35 s.
                    Dim cnt As Integer
                    cnt = cnt + 1
                    If (cnt * waitTime) >= AnglePollTime Then
                        cnt = 0
                        For i = 1 To NofTCM
                            ' Readings below AngleMinDetectLevel are ignored and change nothing.
                            ' The first usable reading only primes MeasAngleOld. After that, a
                            ' change of more than AngleThreshold since the last accepted reading,
                            ' or MeasPress above 0.6, counts as running.
                            If MeasAngle(i) >= AngleMinDetectLevel Then
                                If MeasAngleOld(i) < AngleMinDetectLevel Then
                                    MeasAngleOld(i) = MeasAngle(i)
                                Else
                                    If Math.Abs(MeasAngleOld(i) - MeasAngle(i)) > AngleThreshold Or (MeasPress(i) > 0.6) Then
                                        Debug.Print("Is running from MeasAngle or MeasPress")
                                        MeasAngleOld(i) = MeasAngle(i)
                                        If IsRunning(i) > 0 Then
                                            ' In this mode, TimeRun grows by roughly one poll
                                            ' period per check, about 35,000 ms, rather than by
                                            ' 500 ms.
                                            TimeDiff(i) = (DateTime.Now - TimeStart(i)).TotalMilliseconds
                                            TimeStart(i) = DateTime.Now
                                            TimeRun(i) = TimeRun(i) + TimeDiff(i)
                                        Else
                                            IsRunning(i) = 1
                                            TimeStart(i) = DateTime.Now
                                            'zero time begin
                                            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
                                            conn.Open()
                                            Dim mycommand = New SQLiteCommand(conn)
                                            Dim strCmd As String
                                            If TimeRun(i) = 0 Then
                                                Dim strTime As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                                strCmd = "UPDATE actTcmStatus Set isRunning=1, timeBegin='" & strTime & "' WHERE tcmid='" & i.ToString & "'"
                                            Else
                                                strCmd = "UPDATE actTcmStatus Set isRunning=1 WHERE tcmid='" & i.ToString & "'"
                                            End If
                                            mycommand.CommandText = strCmd
                                            mycommand.ExecuteScalar()
                                            mycommand.Dispose()
                                            conn.Close()
                                        End If
                                    Else
                                        If IsRunning(i) <> 0 Then
                                            IsRunning(i) = 0
                                            Dim conn = New SQLiteConnection("Data Source=" & WMDatabase)
                                            conn.Open()
                                            Dim mycommand = New SQLiteCommand(conn)
                                            Dim strTime As String = ""
                                            Dim strCmd As String = "UPDATE actTcmStatus Set isRunning=0 WHERE tcmid='" & i.ToString & "'"
                                            mycommand.CommandText = strCmd
                                            mycommand.ExecuteScalar()
                                            mycommand.Dispose()
                                            conn.Close()
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Debug.Print(ex.ToString())
            End Try

            timeStampLastPLC = DateTime.Now

            ' Like cnt, countSet keeps its value between passes, so this block runs every 20
            ' passes, about 10 s.
            Dim countSet As Integer
            countSet = countSet + 1
            If countSet * waitTime >= 10000 Then
                countSet = 0
                If smPLCMgr IsNot Nothing Then
                    Try
                        ' The level manager's communication failure is written as the status of
                        ' valve NofValves - 1, and the PLC manager's own failure as valve
                        ' NofValves. Separate Try blocks let the second status be written even
                        ' when the first throws.
                        If kslMgr.ComFail = True Then
                            smPLCMgr.setSingleValveStatus(smPLCMgr.NofValves - 1, 1)
                        Else
                            smPLCMgr.setSingleValveStatus(smPLCMgr.NofValves - 1, 0)
                        End If
                    Catch ex As Exception
                        Debug.Print(ex.ToString())
                    End Try

                    Try
                        If smPLCMgr.ComFail = True Then
                            smPLCMgr.setSingleValveStatus(smPLCMgr.NofValves, 1)
                        Else
                            smPLCMgr.setSingleValveStatus(smPLCMgr.NofValves, 0)
                        End If
                    Catch ex As Exception
                        Debug.Print(ex.ToString())
                    End Try
                End If
            End If
        End While

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Custom Event anEvent As EventHandler
        AddHandler(value As EventHandler)
        End AddHandler
        RemoveHandler(value As EventHandler)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    '========================================================================================================
    Private Sub InitWashMasterParameters()
        ' Scans generalserverconf.xml for Washmaster elements and copies their attributes into the
        ' fields. A later matching element overwrites an earlier one, and a file without one keeps
        ' the defaults. A missing file, or an attribute that cannot convert to its field's type,
        ' throws out of the constructor, since nothing here catches it.
        Dim wsConfigFileName As String
        wsConfigFileName = Application.StartupPath & "\" & "generalserverconf.xml"

        Dim xmlRead As New XmlTextReader(wsConfigFileName)
        ' With no resolver set, external DTDs and entities referenced by the file are not fetched.
        xmlRead.XmlResolver = Nothing
        'Reading xmlfile 
        While xmlRead.Read()
            Select Case (xmlRead.NodeType)
                Case XmlNodeType.Element
                    If (xmlRead.Name = "Washmaster") Then
                        If xmlRead.HasAttributes Then
                            ' If Database is absent, GetAttribute returns Nothing, which replaces
                            ' the default path.
                            WMDatabase = xmlRead.GetAttribute("Database")
                            DefaultPitch = xmlRead.GetAttribute("DefaultPitch")
                            EnableHDLCPPP = xmlRead.GetAttribute("EnableHDLCPPP")
                            NumberOfMotes = xmlRead.GetAttribute("NumberOfMotes")
                            AngleThreshold = xmlRead.GetAttribute("AngleThreshold")
                            AngleMinDetectLevel = xmlRead.GetAttribute("AngleMinDetectLevel")
                            AnglePollTime = xmlRead.GetAttribute("AnglePollTime")
                        End If
                    End If
            End Select
        End While
        xmlRead.Close()
    End Sub
    '========================================================================================================
    Private Sub InitShipMasterParameters()
        ' Called only by the three-argument constructor, and it reads only the Database attribute
        ' of Shipmaster into SMDatabase.
        Dim wsConfigFileName As String
        wsConfigFileName = Application.StartupPath & "\" & "generalserverconf.xml"

        Dim xmlRead As New XmlTextReader(wsConfigFileName)
        xmlRead.XmlResolver = Nothing
        'Reading xmlfile 
        While xmlRead.Read()
            Select Case (xmlRead.NodeType)
                Case XmlNodeType.Element
                    If (xmlRead.Name = "Shipmaster") Then
                        If xmlRead.HasAttributes Then
                            SMDatabase = xmlRead.GetAttribute("Database")
                        End If
                    End If
            End Select
        End While
        xmlRead.Close()
    End Sub

    Private Sub InitLevelMasterParameters()
        ' Runs the same scan for the Levelmaster element, setting LMDatabase, which the tank
        ' settings and measuring-point queries use.
        Dim wsConfigFileName As String
        wsConfigFileName = Application.StartupPath & "\" & "generalserverconf.xml"

        Dim xmlRead As New XmlTextReader(wsConfigFileName)
        xmlRead.XmlResolver = Nothing
        'Reading xmlfile 
        While xmlRead.Read()
            Select Case (xmlRead.NodeType)
                Case XmlNodeType.Element
                    If (xmlRead.Name = "Levelmaster") Then
                        If xmlRead.HasAttributes Then
                            LMDatabase = xmlRead.GetAttribute("Database")
                        End If
                    End If
            End Select
        End While
        xmlRead.Close()
    End Sub

    Private Sub InitDataManagerParameters()
        ' Reads SubscriptionUpdateInterval from the DataManager element; that value paces Notify
        ' and mote polling in the worker.
        Dim wsConfigFileName As String
        wsConfigFileName = Application.StartupPath & "\" & "generalserverconf.xml"

        Dim xmlRead As New XmlTextReader(wsConfigFileName)
        xmlRead.XmlResolver = Nothing
        'Reading xmlfile 
        While xmlRead.Read()
            Select Case (xmlRead.NodeType)
                Case XmlNodeType.Element
                    If (xmlRead.Name = "DataManager") Then
                        If xmlRead.HasAttributes Then
                            _subsUpdateInterval = xmlRead.GetAttribute("SubscriptionUpdateInterval")
                        End If
                    End If
            End Select
        End While
        xmlRead.Close()
    End Sub

    ''' <summary>
    ''' Returns the whole minutes from StartTime to EndTime via DateDiff, or -1 when either string
    ''' does not parse as a date. For example, 10:00 to 11:30 on the same day gives 90, and an end
    ''' before the start gives a negative count.
    ''' </summary>
    Function ElapsedTimeInMinutes(StartTime As String, EndTime As String) As Long
        Dim d1, d2 As DateTime
        Dim x As Long

        ElapsedTimeInMinutes = -1
        If DateTime.TryParse(StartTime, d1) = True Then
            If DateTime.TryParse(EndTime, d2) = True Then
                x = DateDiff(DateInterval.Minute, d1, d2)
                ElapsedTimeInMinutes = x
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the manager's TankCode array. There is no Try here, so a missing kslMgr throws to
    ''' the caller.
    ''' </summary>
    Function getKslTankCodes() As String()
        getKslTankCodes = kslMgr.TankCode
    End Function


    ''' <summary>
    ''' Writes the message as one line; the writer is neither flushed nor closed here.
    ''' </summary>
    Public Shared Sub Log(ByVal logMessage As String, ByVal w As TextWriter)
        w.WriteLine("{0}", logMessage)
    End Sub

    Public Sub initSmPLC()
        Try
            ' A missing PLC manager causes an exception here that is only logged.
            smPLCMgr.InitPLC = False
        Catch ex As Exception
            Debug.Print(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Creates the mote object and waits 2 s before returning. Unlike the other helpers, this one
    ''' rethrows with the error wrapped, so Startup and the constructor fail before the mote arrays
    ''' are sized.
    ''' </summary>
    Private Sub connectToHDLCPPP()
        Try
            oMote = New HDLCPPP.clsMoteData
            Thread.Sleep(2000)

        Catch ex As Exception
            Debug.Print(ex.ToString())
            Throw New System.Exception("Error when connecting to HDLCPPP com object: " + ex.ToString())
        End Try
    End Sub

End Class
