''' <summary>
''' Wraps two KSL450 COM objects, one for stored configuration, alarms and set requests and one for
''' online readings and commands, and mirrors their data into parallel arrays that callers read
''' through properties. Construction connects, loads ship data whose counts size most array groups,
''' sizes the draft and tank arrays, then starts a background thread. That thread runs every second,
''' handing the arrays to the COM getters to be filled and deriving a communication-failure flag
''' from the alarm list. The Set methods write single values through RequestSetVal, keyed by a tank
''' or component number and a short value code. The arrays and the ret field are shared by the
''' caller's thread and the worker, with no locking in this class.
''' </summary>
Public Class KSL450Manager
#Region "Private vars"
    ''' <summary>
    ''' Data object used for ship data, configuration and detector arrays, alarm list, alarm accept,
    ''' file name and every RequestSetVal write.
    ''' </summary>
    Private oKSLData As KSL450.clsKSLData
    ''' <summary>
    ''' Online object used for tank and draft counts, live tank and draft readings, command
    ''' execution and the seawater density setter.
    ''' </summary>
    Private oOnline As KSL450.clsOnline

    ''' <summary>
    ''' Background thread running WorkThreadFunction; it is created and started once, in New.
    ''' </summary>
    Private ksl_thread As System.Threading.Thread
    ''' <summary>
    ''' Last status from a KSL450 call. The code treats 0 as failure and any other value as success.
    ''' Both the public setters and the worker loop write it, so its value at any moment may come
    ''' from either thread.
    ''' </summary>
    Private ret As Short = 0 'code returned from methods
    ''' <summary>
    ''' Loop condition for WorkThreadFunction, checked at the end of each pass; once false, the loop
    ''' finishes the current pass and its one-second sleep before stopping.
    ''' </summary>
    Private doWork As Boolean = True
    ''' <summary>
    ''' Communication-failure flag rewritten by the worker from the alarm list on each successful
    ''' check; it holds -1 or 0 as converted from a Boolean.
    ''' </summary>
    Private sComfail As Short = 0
    'Draft data
    Private sNofDrafts As Short = 0
    ''' <summary>
    ''' Draft reading arrays sized to the online draft count in FillDraftArrays and filled by
    ''' GetDraftData on each worker pass.
    ''' </summary>
    Private strDraftCode As String()
    Private fDrafts As Single() = Nothing
    Private fDraftCorrs() As Single = Nothing
    Private sDraftStats() As Short = Nothing
    ''' <summary>
    ''' Trim and heel values with their status codes come from the same GetDraftData call as the
    ''' draft arrays, so they refresh together and stay 0 until that call first runs.
    ''' </summary>
    Private fTTrim As Single = 0
    Private sTRStat As Short = 0
    Private fHHeel As Single = 0
    Private sHEStat As Short = 0
    'ShipData
    Private sNofTanks As Short = 0
    ''' <summary>
    ''' All ship fields and counts below are filled by one GetShipData call in FillShipData; only
    ''' the seawater density can change later, through the SWDens setter.
    ''' </summary>
    Private strShipName As String
    Private strHullNumber As String
    Private fShipLength As Single
    Private fShipBreadth As Single
    Private fSWDens As Single
    Private sFilterOn As Short
    Private sTHCorrOn As Short
    Private fAlarmHyst As Single
    Private sDraftType As Short
    Private fAlpha As Single
    Private fBeta As Single
    Private sLatitude As Short
    ''' <summary>
    ''' Counts that size the groups below: sNofTankC and sNofDraftC the configuration arrays,
    ''' sNofLevelD, sNofDensD and sNofDraftD the detector arrays, sNofPressS and sNofRadarS the
    ''' sensor arrays. The worker skips the level, density, draft and sensor groups whose count is
    ''' 0.
    ''' </summary>
    Private sNofTankC As Short
    Private sNofDraftC As Short
    Private sNofTrimC As Short
    Private sNofHeelC As Short
    Private sNofATMC As Short
    Private sNofLevelD As Short
    Private sNofPressD As Short
    Private sNofDensD As Short
    Private sNofTempHD As Short
    Private sNofTempMD As Short
    Private sNofTempLD As Short
    Private sNofDraftD As Short
    Private sNofTrimD As Short
    Private sNofHeelD As Short
    Private sNofATMD As Short
    Private sNofPressS As Short
    Private sNofRadarS As Short
    Private sNofTempS As Short
    Private sNofInclS As Short

    'TankdescrArrays
    Private fMaxLevel() As Single = Nothing
    ''' <summary>
    ''' FillTankArrays sizes the two alarm percentage arrays by sNofLevelD and fMaxLevel by the
    ''' online tank count; FillTankAuxData fills all three in one call.
    ''' </summary>
    Private fHAlarmPct() As Single = Nothing
    Private fLAlarmPct() As Single = Nothing
    ''' <summary>
    ''' Tank configuration arrays, each sized by sNofTankC and filled together by one GetTankCData
    ''' call per worker pass.
    ''' </summary>
    Private strTankCode() As String = Nothing
    Private strTName() As String = Nothing
    Private sLRef() As Short = Nothing
    Private sPRef() As Short = Nothing
    Private sDRef() As Short = Nothing
    Private sTHRef() As Short = Nothing
    Private sTMRef() As Short = Nothing
    Private sTLRef() As Short = Nothing
    Private strCrgCat() As String = Nothing
    Private fDeV15C() As Single = Nothing
    Private fAP_LCF() As Single = Nothing
    Private fCL_TCF() As Single = Nothing
    Private sVTRef() As Short = Nothing
    Private fVVolume() As Single = Nothing
    Private fMaxVolume() As Single = Nothing
    Private fMeanTemp() As Single = Nothing
    Private sMTStatus() As Short = Nothing
    'TankData1Arrays
    Private strDDraftCode() As String = Nothing
    Private strDRName() As String = Nothing
    Private sDDRRef() As Short = Nothing
    Private fDRAP_LCF() As Single = Nothing
    Private fDRCL_TCF() As Single = Nothing
    'TankData2Arrays
    Private strTCode() As String = Nothing
    ''' <summary>
    ''' Live tank readings from GetTankData3, sized by the online tank count; each reading array is
    ''' paired with a status array of the same size.
    ''' </summary>
    Private fUllage() As Single = Nothing
    Private fUllCorr() As Single = Nothing
    Private sULStat() As Short = Nothing
    Private fInnage() As Single = Nothing
    Private fInnCorr() As Single = Nothing
    Private sINStat() As Short = Nothing
    Private fVolume() As Single = Nothing
    Private sVOStat() As Short = Nothing
    Private fDensity() As Single = Nothing
    Private sDEStat() As Short = Nothing
    Private fTempH() As Single = Nothing
    Private sTHStat() As Short = Nothing
    Private fTempM() As Single = Nothing
    Private sTMStat() As Short = Nothing
    Private fTempL() As Single = Nothing
    Private sTLStat() As Short = Nothing
    Private fMtemp() As Single = Nothing
    Private sMTStat() As Short = Nothing
    Private fPressure() As Single = Nothing
    Private sPRStat() As Short = Nothing
    Private fFlowRate() As Single = Nothing
    Private sFRStat() As Short = Nothing
    'LevelDarrays
    Private sLRef1() As Short = Nothing
    ''' <summary>
    ''' Level detector arrays, sized by sNofLevelD and filled by GetLevelDData; the level alarm,
    ''' speed, min/max and offset properties below read from this group.
    ''' </summary>
    Private sLRef2() As Short = Nothing
    Private sType() As Short = Nothing
    Private fKLevel() As Single = Nothing
    Private fULevel() As Single = Nothing
    Private fFLevel() As Single = Nothing
    Private fLevel() As Single = Nothing
    Private fSpeed() As Single = Nothing
    Private fTime() As Single = Nothing
    Private fMin() As Single = Nothing
    Private fMax() As Single = Nothing
    Private sLStatus() As Short = Nothing
    Private sLAlarm() As Short = Nothing
    Private fLHHAlarm() As Single = Nothing
    Private fLHAlarm() As Single = Nothing
    Private fLLLAlarm() As Single = Nothing
    Private fLLAlarm() As Single = Nothing
    Private fAP_MP() As Single = Nothing
    Private fCL_MP() As Single = Nothing
    Private fMeof1() As Single = Nothing
    Private fMeof2() As Single = Nothing
    'DensDArrays
    Private sDERef1() As Short = Nothing
    ''' <summary>
    ''' Density detector arrays, sized by sNofDensD and filled by GetDensDData.
    ''' </summary>
    Private sDERef2() As Short = Nothing
    Private sDEType() As Short = Nothing
    Private fDEDens() As Single = Nothing
    Private fDEMin() As Single = Nothing
    Private fDEMax() As Single = Nothing
    Private sDEStatus() As Short = Nothing
    Private sDEAlarm() As Short = Nothing
    Private fDEHAlarm() As Single = Nothing
    Private fDELAlarm() As Single = Nothing
    Private fDEActHight() As Single = Nothing
    Private fDEMeof1() As Single = Nothing
    Private fDEMeof2() As Single = Nothing
    'DraftDArrays
    Private sDRRef() As Short = Nothing
    ''' <summary>
    ''' Draft detector arrays, sized by sNofDraftD and filled by GetDraftDData.
    ''' </summary>
    Private sDRType() As Short = Nothing
    Private fKDraft() As Single = Nothing
    Private fUDraft() As Single = Nothing
    Private fFDraft() As Single = Nothing
    Private fDraft() As Single = Nothing
    Private fDRSpeed() As Single = Nothing
    Private fDRTime() As Single = Nothing
    Private fDRMin() As Single = Nothing
    Private fDRMax() As Single = Nothing
    Private sDRStatus() As Short = Nothing
    Private sDRAlarm() As Short = Nothing
    Private fDRHHAlarm() As Single = Nothing
    Private fDRHAlarm() As Single = Nothing
    Private fDRLLAlarm() As Single = Nothing
    Private fDRLAlarm() As Single = Nothing
    Private fDRAP_MP() As Single = Nothing
    Private fDRCL_MP() As Single = Nothing
    Private fDRMeof() As Single = Nothing
    'PressSArrays
    Private strPName() As String = Nothing
    ''' <summary>
    ''' Pressure sensor arrays, sized by sNofPressS and filled by GetPressSData; each of the six
    ''' Inn/Out array pairs holds one value per sensor.
    ''' </summary>
    Private fPInput() As Single = Nothing
    Private fPPress() As Single = Nothing
    Private fPInn1() As Single = Nothing
    Private fPOut1() As Single = Nothing
    Private fPInn2() As Single = Nothing
    Private fPOut2() As Single = Nothing
    Private fPInn3() As Single = Nothing
    Private fPOut3() As Single = Nothing
    Private fPInn4() As Single = Nothing
    Private fPOut4() As Single = Nothing
    Private fPInn5() As Single = Nothing
    Private fPOut5() As Single = Nothing
    Private fPInn6() As Single = Nothing
    Private fPOut6() As Single = Nothing
    Private fPGain() As Single = Nothing
    Private fPOffset() As Single = Nothing
    Private sPVented() As Short = Nothing
    Private sPDAUType() As Short = Nothing
    Private strPDAU() As String = Nothing
    Private sPChannel() As Short = Nothing
    Private sPStatus() As Short = Nothing
    'RadarSArrays
    Private strRName() As String = Nothing
    ''' <summary>
    ''' Radar sensor arrays, sized by sNofRadarS and filled by GetRadarSData, laid out like the
    ''' pressure group.
    ''' </summary>
    Private fRInput() As Single = Nothing
    Private fRLevel() As Single = Nothing
    Private fRInn1() As Single = Nothing
    Private fROut1() As Single = Nothing
    Private fRInn2() As Single = Nothing
    Private fROut2() As Single = Nothing
    Private fRInn3() As Single = Nothing
    Private fROut3() As Single = Nothing
    Private fRInn4() As Single = Nothing
    Private fROut4() As Single = Nothing
    Private fRInn5() As Single = Nothing
    Private fROut5() As Single = Nothing
    Private fRInn6() As Single = Nothing
    Private fROut6() As Single = Nothing
    Private fRGain() As Single = Nothing
    Private fROffset() As Single = Nothing
    Private sRDAUType() As Short = Nothing
    Private strRDAU() As String = Nothing
    Private sRChannel() As Short = Nothing
    Private sRStatus() As Short = Nothing
#End Region

    ''' <summary>
    ''' Connecting and FillShipData must run first: the counts they load size the arrays in
    ''' FillDraftArrays and FillTankArrays, and the worker relies on both. An exception from
    ''' connecting, ship data or draft array sizing leaves New before the thread is created;
    ''' FillTankArrays reports errors in its return string, which is discarded here.
    ''' </summary>
    Public Sub New()

        connectToKSL450()
        FillShipData()
        FillDraftArrays()
        FillTankArrays()

        ksl_thread = New System.Threading.Thread(AddressOf WorkThreadFunction)
        ' As a background thread it does not keep the process running once the foreground threads
        ' end.
        ksl_thread.IsBackground = True

        ' A newly created thread is not alive yet, so this branch runs on each construction and
        ' starts the loop.
        If Not ksl_thread.IsAlive Then
            doWork = True
            ksl_thread.Start()

        End If
    End Sub

#Region "Initialization"
    ''' <summary>
    ''' Creates both COM objects, then waits two seconds before returning, so the first GetShipData
    ''' call comes at least two seconds after creation. A creation error is printed and rethrown
    ''' with its full text inside the new message.
    ''' </summary>
    Private Sub connectToKSL450()
        Try
            oOnline = New KSL450.clsOnline
            oKSLData = New KSL450.clsKSLData
            System.Threading.Thread.Sleep(2000)
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when connecting to KSL450 com object: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Loads every ship field and count in one call and returns the status code converted to a
    ''' string, so a status of 1 returns "1". A 0 status is thrown inside the Try, caught by its own
    ''' Catch and rethrown wrapped, so the final message holds both texts.
    ''' </summary>
    Public Function FillShipData() As String
        Try
            ret = oKSLData.GetShipData(strShipName, strHullNumber, fShipLength, fShipBreadth, fSWDens, sFilterOn, sTHCorrOn, fAlarmHyst, sDraftType, fAlpha, fBeta, sLatitude, sNofTankC, sNofDraftC, sNofTrimC, sNofHeelC, sNofATMC, sNofLevelD, sNofPressD, sNofDensD, sNofTempHD, sNofTempMD, sNofTempLD, sNofDraftD, sNofTrimD, sNofHeelD, sNofATMD, sNofPressS, sNofRadarS, sNofTempS, sNofInclS)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetShipData")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Ship data: " & ex.ToString)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Fills the max level and high/low alarm percentage arrays in one call and returns the status
    ''' as a string; a 0 status ends in a wrapped exception, as in FillShipData.
    ''' </summary>
    Public Function FillTankAuxData() As String
        Try
            ret = oKSLData.GetTankAuxData(fMaxLevel, fHAlarmPct, fLAlarmPct)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetTankAuxData")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Aux data: " & ex.ToString)
        End Try
        Return ret
    End Function
#End Region

    ''' <summary>
    ''' Writes one density value for a tank under code "DE". Every setter here passes the same fixed
    ''' first argument to RequestSetVal; havedata is passed along and never read afterward. Returns
    ''' the status code itself.
    ''' </summary>
    Public Function SetDensity(tanknr As Integer, densityvalue As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "DE", densityvalue, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting density: " & ex.ToString)
        End Try
        Return ret
    End Function

    Public Function SetLevelAlarm(tanknr As Integer, HA As Single, LA As Single)
        Dim havedata As Integer
        Try
            ' High alarm goes under "LB" and low alarm under "LC". Each write has its own Try so
            ' the message names the failing one; when the first write fails its Catch rethrows, so
            ' the second is not attempted.
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LB", HA, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting level high alarm: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LC", LA, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting level low alarm: " & ex.ToString)
        End Try
        ' Reached only after both writes succeed, so 1 is returned rather than the last status.
        Return 1
    End Function

    ''' <summary>
    ''' Same two-step pattern as SetLevelAlarm for alarm percentages, using codes "LE" for high and
    ''' "LF" for low; returns 1 after both writes.
    ''' </summary>
    Public Function SetLevelAlarmPct(tanknr As Integer, HAP As Single, LAP As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LE", HAP, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting level high alarm %: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LF", LAP, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting level low alarm %: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Writes the tank's two CF values under "TAL" and "TCT", in that order; a failed first write
    ''' stops the second, and success returns 1.
    ''' </summary>
    Public Function SetTankCF(tanknr As Integer, AP_LCF As Single, CL_TCF As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "TAL", AP_LCF, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Tank AP_LCF: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "TCT", CL_TCF, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Tank CL_TCF: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Draft counterpart of SetTankCF, indexed by draft number, with codes "DRL" and "DRT".
    ''' </summary>
    Public Function SetDraftCF(draftnr As Integer, AP_LCF As Single, CL_TCF As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", draftnr, "DRL", AP_LCF, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Draft AP_LCF: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", draftnr, "DRT", CL_TCF, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Draft CL_TCF: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Writes the level's two MP values under "LAM" and "LCM" for the given tank number; same
    ''' stop-on-first-failure order, returns 1.
    ''' </summary>
    Public Function SetLevelMP(tanknr As Integer, AP_MP As Single, CL_MP As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LAM", AP_MP, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Level AP_MP: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LCM", CL_MP, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Level CL_MP: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Draft counterpart of SetLevelMP with codes "DRA" and "DRC", indexed by draft number.
    ''' </summary>
    Public Function SetDraftMP(draftnr As Integer, AP_MP As Single, CL_MP As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", draftnr, "DRA", AP_MP, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Draft AP_MP: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", draftnr, "DRC", CL_MP, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Draft CL_MP: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Writes both level offsets under "LM1" then "LM2"; the second is skipped if the first throws.
    ''' </summary>
    Public Function SetLevelMechOffs(tanknr As Integer, MechOffs1 As Single, MechOffs2 As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LM1", MechOffs1, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Level MechOffs1: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "LM2", MechOffs2, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Level MechOffs2: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Density counterpart of SetLevelMechOffs, with codes "DM1" and "DM2".
    ''' </summary>
    Public Function SetDensityMechOffs(tanknr As Integer, MechOffs1 As Single, MechOffs2 As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "DM1", MechOffs1, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Dens MechOffs1: " & ex.ToString)
        End Try
        Try
            ret = oKSLData.RequestSetVal("jmvb1", tanknr, "DM2", MechOffs2, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Dens MechOffs2: " & ex.ToString)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Single write under "DRM"; unlike the two-value setters it returns the status code, not 1.
    ''' </summary>
    Public Function SetDraftMechOffs(draftnr As Integer, MechOffs As Single)
        Dim havedata As Integer
        Try
            ret = oKSLData.RequestSetVal("jmvb1", draftnr, "DRM", MechOffs, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Draft MechOffs: " & ex.ToString)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Type doubles as the value code, so a draft gain is sent as "DRPG" or "DRRG" exactly as
    ''' given. Any other Type falls to the empty Case Else: nothing is sent and 1 is still returned,
    ''' so the result alone does not show whether a write happened.
    ''' </summary>
    Public Function SetDraftGain(compnr As Integer, Gain As Single, Type As String)
        Dim havedata As Integer
        Select Case Type
            Case "DRPG", "DRRG" 'only allowed for sensors not "GP"
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type, Gain, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting Gain: " & ex.ToString)
                End Try
            Case Else
        End Select

        Return 1
    End Function

    ''' <summary>
    ''' Same filter as SetDraftGain for offsets: only "DRPF" and "DRRF" are sent, any other Type
    ''' sends nothing and returns 1.
    ''' </summary>
    Public Function SetDraftOffset(compnr As Integer, Offs As Single, Type As String)
        Dim havedata As Integer
        Select Case Type
            Case "DRPF", "DRRF" 'only allowed for sensors not "GP"
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type, Offs, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting Offs: " & ex.ToString)
                End Try
            Case Else
        End Select

        Return 1
    End Function

    ''' <summary>
    ''' Same filter for raw inputs: only "DRPW" and "DRRW" are sent; other values send nothing and
    ''' return 1.
    ''' </summary>
    Public Function SetDraftRawInput(compnr As Integer, RawInput As Single, Type As String)
        Dim havedata As Integer
        Select Case Type
            Case "DRPW", "DRRW" 'only allowed for sensors not "GP"
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type, RawInput, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting RawInput1: " & ex.ToString)
                End Try
            Case Else
        End Select

        Return 1
    End Function

    ''' <summary>
    ''' Writes one gain per sensor by appending the sensor number to Type: "LPG" sends Gain1 as
    ''' "LPG1" and Gain2 as "LPG2". Types outside the list send nothing and return 1; a failed first
    ''' write stops the second.
    ''' </summary>
    Public Function SetLevelandDensityGains(compnr As Integer, Gain1 As Single, Gain2 As Single, Type As String)
        Dim havedata As Integer
        Select Case Type
            Case "LPG", "LRG", "DPG", "DRG" 'only allowed for sensors not "GP"
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "1", Gain1, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting Gain1: " & ex.ToString)
                End Try
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "2", Gain2, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting Gain2: " & ex.ToString)
                End Try
            Case Else
        End Select

        Return 1
    End Function

    ''' <summary>
    ''' Offset version of SetLevelandDensityGains: "DPF" sends Offs1 as "DPF1" and Offs2 as "DPF2";
    ''' other Type values send nothing and return 1.
    ''' </summary>
    Public Function SetLevelandDensityOffsets(compnr As Integer, Offs1 As Single, Offs2 As Single, Type As String)
        Dim havedata As Integer
        Select Case Type
            Case "LPF", "LRF", "DPF", "DRF" 'only allowed for sensors not "GP"
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "1", Offs1, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting Offs1: " & ex.ToString)
                End Try
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "2", Offs2, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting Offs2: " & ex.ToString)
                End Try
            Case Else
        End Select

        Return 1
    End Function


    ''' <summary>
    ''' Raw-input version of the same pattern: "LRW" sends RawInput1 as "LRW1" and RawInput2 as
    ''' "LRW2"; other Type values send nothing and return 1.
    ''' </summary>
    Public Function SetLevelandDensityRawInputs(compnr As Integer, RawInput1 As Single, RawInput2 As Single, Type As String)
        Dim havedata As Integer
        Select Case Type
            Case "LPW", "LRW", "DPW", "DRW" 'only allowed for sensors not "GP"
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "1", RawInput1, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting RawInput1: " & ex.ToString)
                End Try
                Try
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "2", RawInput2, havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Throw New Exception("Error when setting RawInput2: " & ex.ToString)
                End Try
            Case Else
        End Select

        Return 1
    End Function

    ''' <summary>
    ''' Writes a table of input/output point pairs, two RequestSetVal calls per point. A Type whose
    ''' first two characters are not "DR" is treated as a two-sensor table and needs at least 12
    ''' entries in both Inn and Out, 0 to 5 for sensor 1 and 6 to 11 for sensor 2; a "DR" Type reads
    ''' only 0 to 5. Shorter arrays raise an index error that the Catch wraps. Points sent before a
    ''' failure stay written. Returns 1 when all points are sent.
    ''' </summary>
    Public Function SetLinTabs(compnr As Integer, Inn As Single(), Out As Single(), Type As String)
        Dim havedata As Integer, i As Integer

        If Mid(Type, 1, 2) <> "DR" Then 'levels

            'setting points for first sensor
            Try
                For i = 0 To 5
                    ' & binds looser than +, so i + 1 is added first: Type "LP" with i = 0 writes
                    ' "LPI11", then its output "LPO11".
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "I1" & i + 1, Inn(i), havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "O1" & i + 1, Out(i), havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Next
            Catch ex As Exception
                Debug.Print(ex.ToString)
                Throw New Exception("Error when setting LinTabs for sensor # 1: " & ex.ToString)
            End Try

            'setting points for second sensor
            Try
                For i = 6 To 11
                    ' i - 6 + 1 renumbers entries 6 to 11 as points 1 to 6: i = 6 writes "LPI21"
                    ' and i = 11 writes "LPI26".
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "I2" & i - 6 + 1, Inn(i), havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "O2" & i - 6 + 1, Out(i), havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Next
            Catch ex As Exception
                Debug.Print(ex.ToString)
                Throw New Exception("Error when setting LinTabs for sensor # 2: " & ex.ToString)
            End Try
        Else
            'setting points for draft sensor
            Try
                For i = 0 To 5 'max 6
                    ' Draft codes carry no sensor digit: Type "DRP" with i = 0 writes "DRPI1" and
                    ' "DRPO1".
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "I" & i + 1, Inn(i), havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                    ret = oKSLData.RequestSetVal("jmvb1", compnr, Type & "O" & i + 1, Out(i), havedata)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestSetVal")
                Next
            Catch ex As Exception
                Debug.Print(ex.ToString)
                Throw New Exception("Error when setting draft LinTabs for sensor: " & ex.ToString)
            End Try
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Accepts the alarm on one tank channel and returns the status code; a 0 status throws.
    ''' </summary>
    Public Function AlarmAccept(tanknr As Short)
        Dim havedata As Integer
        Try
            ' Zero-pads then keeps the last three characters: tanknr 7 gives "0007", then "007",
            ' so chancode is "00LE007"; a number above 999 keeps only its last three digits, 1234
            ' giving "00LE234".
            Dim chancode = "00LE" & Right("000" & tanknr, 3)
            ret = oKSLData.RequestAccept("jmvb1", chancode, havedata)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.RequestAccept")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when request for alarm accept: " & ex.ToString)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the text the COM call leaves in strAlarmList. The status is held in a local ret that
    ''' hides the class field, so this call does not change the shared status. A 0 status throws;
    ''' the worker catches that.
    ''' </summary>
    Public Function GetAlarmList() As String
        Dim strAlarmList As String = ""
        Try
            Dim ret As String = oKSLData.GetAlarmList(strAlarmList)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetAlarmList")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when saving configuration: " & ex.ToString)
        End Try
        Return strAlarmList
    End Function

    Public Function AcceptSensors()
        ' Execute takes a string array, here holding the single command name.
        Dim Cmd(0) As String
        Cmd(0) = "AcceptSensors"
        Try
            ' Returns the Execute status; 0 throws a wrapped exception.
            ret = oOnline.Execute(Cmd)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oOnline.Execute: AcceptSensors")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when accepting sensors: " & ex.ToString)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Sends the single command "Save" through the online object the same way AcceptSensors does,
    ''' and returns its status.
    ''' </summary>
    Public Function Save()
        Dim Cmd(0) As String
        Cmd(0) = "Save"
        Try
            ret = oOnline.Execute(Cmd)
            If ret = 0 Then Throw New Exception("An exception has occurred when Calling oOnline.Execute: Save")
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when saving configuration: " & ex.ToString)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Sizes every draft array group before the worker first fills them. Reading getNoOfDrafts
    ''' queries the online object and stores the count in sNofDrafts. With 0 drafts it returns a
    ''' message before any ReDim, leaving all draft groups, including the configuration and detector
    ''' ones, as Nothing.
    ''' </summary>
    Public Function FillDraftArrays() As String
        'get nr. of drafts
        Dim getC As Short = getNoOfDrafts
        If getC = 0 Then Return "No drafts found"
        'fill arrays ProbeC
        Try
            ' An upper bound of N - 1 gives N elements: 4 drafts give indexes 0 to 3.
            ReDim strDraftCode(getC - 1)
            ReDim fDrafts(getC - 1)
            ReDim fDraftCorrs(getC - 1)
            ReDim sDraftStats(getC - 1)
            ' These groups use ship-data counts instead of the online count; a count of 0 gives
            ' ReDim x(-1), which is an empty array, not an error.
            ReDim strDDraftCode(sNofDraftC - 1)
            ReDim strDRName(sNofDraftC - 1)
            ReDim sDDRRef(sNofDraftC - 1)
            ReDim fDRAP_LCF(sNofDraftC - 1)
            ReDim fDRCL_TCF(sNofDraftC - 1)
            ReDim sDRRef(sNofDraftD - 1)
            ReDim sDRType(sNofDraftD - 1)
            ReDim fKDraft(sNofDraftD - 1)
            ReDim fUDraft(sNofDraftD - 1)
            ReDim fFDraft(sNofDraftD - 1)
            ReDim fDraft(sNofDraftD - 1)
            ReDim fDRSpeed(sNofDraftD - 1)
            ReDim fDRTime(sNofDraftD - 1)
            ReDim fDRMin(sNofDraftD - 1)
            ReDim fDRMax(sNofDraftD - 1)
            ReDim sDRStatus(sNofDraftD - 1)
            ReDim sDRAlarm(sNofDraftD - 1)
            ReDim fDRHHAlarm(sNofDraftD - 1)
            ReDim fDRHAlarm(sNofDraftD - 1)
            ReDim fDRLLAlarm(sNofDraftD - 1)
            ReDim fDRLAlarm(sNofDraftD - 1)
            ReDim fDRAP_MP(sNofDraftD - 1)
            ReDim fDRCL_MP(sNofDraftD - 1)
            ReDim fDRMeof(sNofDraftD - 1)
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when setting Draft arrays: " & ex.ToString)
        End Try
        ' Returns ret as a string; at this point it holds the last status stored by an earlier
        ' call such as FillShipData, since nothing here sets it.
        Return ret
    End Function


    ''' <summary>
    ''' Unlike FillDraftArrays, a failure is returned as text instead of thrown, and success returns
    ''' Nothing. An online tank count of 0 returns "No tanks found" before any array is sized, which
    ''' also skips the level, density, radar and pressure groups even when their own counts are
    ''' nonzero.
    ''' </summary>
    Public Function FillTankArrays() As String
        Dim strRet As String = Nothing
        'get nr. of tanks
        Dim getC As Short = getNoOfTanks
        If getC = 0 Then Return "No tanks found"
        'fill arrays ProbeC
        Try
            ' Configuration arrays follow sNofTankC from ship data, while the live arrays further
            ' down follow getC from the online object; the two counts come from different calls.
            ReDim strTankCode(sNofTankC - 1)
            ReDim strTName(sNofTankC - 1)
            ReDim sLRef(sNofTankC - 1)
            ReDim sPRef(sNofTankC - 1)
            ReDim sDRef(sNofTankC - 1)
            ReDim sTHRef(sNofTankC - 1)
            ReDim sTMRef(sNofTankC - 1)
            ReDim sTLRef(sNofTankC - 1)
            ReDim strCrgCat(sNofTankC - 1)
            ReDim fDeV15C(sNofTankC - 1)
            ReDim fAP_LCF(sNofTankC - 1)
            ReDim fCL_TCF(sNofTankC - 1)
            ReDim sVTRef(sNofTankC - 1)
            ReDim fVVolume(sNofTankC - 1)
            ReDim fMaxVolume(sNofTankC - 1)
            ReDim fMeanTemp(sNofTankC - 1)
            ReDim sMTStatus(sNofTankC - 1)
            'fill arrays TankData2
            ReDim fMaxLevel(getC - 1)
            ' Live reading arrays, like fMaxLevel above, use the online count getC.
            ReDim strTCode(getC - 1)
            ReDim fUllage(getC - 1)
            ReDim fUllCorr(getC - 1)
            ReDim sULStat(getC - 1)
            ReDim fInnage(getC - 1)
            ReDim fInnCorr(getC - 1)
            ReDim sINStat(getC - 1)
            ReDim fVolume(getC - 1)
            ReDim sVOStat(getC - 1)
            ReDim fDensity(getC - 1)
            ReDim sDEStat(getC - 1)
            ReDim fTempH(getC - 1)
            ReDim sTHStat(getC - 1)
            ReDim fTempM(getC - 1)
            ReDim sTMStat(getC - 1)
            ReDim fTempL(getC - 1)
            ReDim sTLStat(getC - 1)
            ReDim fMtemp(getC - 1)
            ReDim sMTStat(getC - 1)
            ReDim fPressure(getC - 1)
            ReDim sPRStat(getC - 1)
            ReDim fFlowRate(getC - 1)
            ReDim sFRStat(getC - 1)
            'fill arrays TankdataD
            ReDim sLRef1(sNofLevelD - 1)
            ReDim sLRef2(sNofLevelD - 1)
            ReDim sType(sNofLevelD - 1)
            ReDim fKLevel(sNofLevelD - 1)
            ReDim fULevel(sNofLevelD - 1)
            ReDim fFLevel(sNofLevelD - 1)
            ReDim fLevel(sNofLevelD - 1)
            ReDim fSpeed(sNofLevelD - 1)
            ReDim fTime(sNofLevelD - 1)
            ReDim fMin(sNofLevelD - 1)
            ReDim fMax(sNofLevelD - 1)
            ReDim sLStatus(sNofLevelD - 1)
            ReDim sLAlarm(sNofLevelD - 1)
            ReDim fLHHAlarm(sNofLevelD - 1)
            ReDim fLHAlarm(sNofLevelD - 1)
            ReDim fLLLAlarm(sNofLevelD - 1)
            ReDim fLLAlarm(sNofLevelD - 1)
            ReDim fAP_MP(sNofLevelD - 1)
            ReDim fCL_MP(sNofLevelD - 1)
            ReDim fMeof1(sNofLevelD - 1)
            ReDim fMeof2(sNofLevelD - 1)
            ' The alarm percentage arrays take the level detector count here, not the tank count.
            ReDim fHAlarmPct(sNofLevelD - 1)
            ReDim fLAlarmPct(sNofLevelD - 1)
            ' Density detector arrays follow sNofDensD; a count of 0 gives empty arrays and the
            ' worker then skips the group.
            ReDim sDERef1(sNofDensD - 1)
            ReDim sDERef2(sNofDensD - 1)
            ReDim sDEType(sNofDensD - 1)
            ReDim fDEDens(sNofDensD - 1)
            ReDim fDEMin(sNofDensD - 1)
            ReDim fDEMax(sNofDensD - 1)
            ReDim sDEStatus(sNofDensD - 1)
            ReDim sDEAlarm(sNofDensD - 1)
            ReDim fDEHAlarm(sNofDensD - 1)
            ReDim fDELAlarm(sNofDensD - 1)
            ReDim fDEActHight(sNofDensD - 1)
            ReDim fDEMeof1(sNofDensD - 1)
            ReDim fDEMeof2(sNofDensD - 1)
            'fill arrays RadarS
            ReDim strRName(sNofRadarS - 1)
            ReDim fRInput(sNofRadarS - 1)
            ReDim fRLevel(sNofRadarS - 1)
            ReDim fRInn1(sNofRadarS - 1)
            ReDim fROut1(sNofRadarS - 1)
            ReDim fRInn2(sNofRadarS - 1)
            ReDim fROut2(sNofRadarS - 1)
            ReDim fRInn3(sNofRadarS - 1)
            ReDim fROut3(sNofRadarS - 1)
            ReDim fRInn4(sNofRadarS - 1)
            ReDim fROut4(sNofRadarS - 1)
            ReDim fRInn5(sNofRadarS - 1)
            ReDim fROut5(sNofRadarS - 1)
            ReDim fRInn6(sNofRadarS - 1)
            ReDim fROut6(sNofRadarS - 1)
            ReDim fRGain(sNofRadarS - 1)
            ReDim fROffset(sNofRadarS - 1)
            ReDim sRDAUType(sNofRadarS - 1)
            ReDim strRDAU(sNofRadarS - 1)
            ReDim sRChannel(sNofRadarS - 1)
            ReDim sRStatus(sNofRadarS - 1)
            'fill arrays PressureS
            ReDim strPName(sNofPressS - 1)
            ReDim fPInput(sNofPressS - 1)
            ReDim fPPress(sNofPressS - 1)
            ReDim fPInn1(sNofPressS - 1)
            ReDim fPOut1(sNofPressS - 1)
            ReDim fPInn2(sNofPressS - 1)
            ReDim fPOut2(sNofPressS - 1)
            ReDim fPInn3(sNofPressS - 1)
            ReDim fPOut3(sNofPressS - 1)
            ReDim fPInn4(sNofPressS - 1)
            ReDim fPOut4(sNofPressS - 1)
            ReDim fPInn5(sNofPressS - 1)
            ReDim fPOut5(sNofPressS - 1)
            ReDim fPInn6(sNofPressS - 1)
            ReDim fPOut6(sNofPressS - 1)
            ReDim fPGain(sNofPressS - 1)
            ReDim fPOffset(sNofPressS - 1)
            ReDim sPVented(sNofPressS - 1)
            ReDim sPDAUType(sNofPressS - 1)
            ReDim strPDAU(sNofPressS - 1)
            ReDim sPChannel(sNofPressS - 1)
            ReDim sPStatus(sNofPressS - 1)

        Catch ex As Exception
            Debug.Print(ex.ToString)
            ' The error text becomes the return value; arrays resized before the failing ReDim
            ' keep their new size.
            strRet = "Error when setting Tank arrays: " & ex.ToString
        End Try
        Return strRet
    End Function

#Region "Properties"
#Region "Counter properties"
    ''' <summary>
    ''' Each read calls the online object again and overwrites sNofTanks, which the worker uses to
    ''' decide whether to refresh tank data.
    ''' </summary>
    Public ReadOnly Property getNoOfTanks() As Short
        Get
            sNofTanks = oOnline.GetNumberOfTanks
            Return sNofTanks
        End Get
    End Property

    ''' <summary>
    ''' Each read calls the online object and caches the result in sNofDrafts.
    ''' </summary>
    Public ReadOnly Property getNoOfDrafts() As Short
        Get
            sNofDrafts = oOnline.GetNumberOfDrafts
            Return sNofDrafts
        End Get
    End Property
#End Region

#Region "Config file name"
    ''' <summary>
    ''' Starts from an empty string and returns whatever GetKSLFileName leaves in it; the call's
    ''' status is not checked.
    ''' </summary>
    Public ReadOnly Property getKSLFileName() As String
        Get
            Dim strFName As String = Nothing
            strFName = ""
            oKSLData.GetKSLFileName(strFName)
            Return strFName
        End Get
    End Property
#End Region

#Region "Tank Arrays"
    ''' <summary>
    ''' The array properties return the array object held in the field when read; the worker writes
    ''' these fields every second, so values can change between two reads.
    ''' </summary>
    Public ReadOnly Property TankCode() As String()
        Get
            Return strTankCode
        End Get
    End Property
    Public ReadOnly Property TName() As String()
        Get
            Return strTName
        End Get
    End Property
    Public ReadOnly Property LRef() As Short()
        Get
            Return sLRef
        End Get
    End Property
    Public ReadOnly Property PRef() As Short()
        Get
            Return sPRef
        End Get
    End Property
    Public ReadOnly Property DRef() As Short()
        Get
            Return sDRef
        End Get
    End Property
    Public ReadOnly Property THRef() As Short()
        Get
            Return sTHRef
        End Get
    End Property
    Public ReadOnly Property TMRef() As Short()
        Get
            Return sTMRef
        End Get
    End Property
    Public ReadOnly Property TLRef() As Short()
        Get
            Return sTLRef
        End Get
    End Property
    Public ReadOnly Property CrgCat() As String()
        Get
            Return strCrgCat
        End Get
    End Property
    Public ReadOnly Property DeV15C() As Single()
        Get
            Return fDeV15C
        End Get
    End Property
    Public ReadOnly Property AP_LCF() As Single()
        Get
            Return fAP_LCF
        End Get
    End Property
    Public ReadOnly Property CL_TCF() As Single()
        Get
            Return fCL_TCF
        End Get
    End Property
    Public ReadOnly Property VTRef() As Short()
        Get
            Return sVTRef
        End Get
    End Property
    Public ReadOnly Property VVolume() As Single()
        Get
            Return fVVolume
        End Get
    End Property
    Public ReadOnly Property UllageCorr() As Single()
        Get
            Return fUllCorr
        End Get
    End Property

    Public ReadOnly Property InnageCorr() As Single()
        Get
            Return fInnCorr
        End Get
    End Property

    Public ReadOnly Property Volume() As Single()
        Get
            Return fVolume
        End Get
    End Property

    Public ReadOnly Property VOStatus() As Short()
        Get
            Return sVOStat
        End Get
    End Property

    Public ReadOnly Property MaxVolume() As Single()
        Get
            Return fMaxVolume
        End Get
    End Property


    Public ReadOnly Property MaxLevel() As Single()
        Get
            Return fMaxLevel
        End Get
    End Property

    ''' <summary>
    ''' Returns fMtemp from the live GetTankData3 call, not fMeanTemp from the configuration call.
    ''' </summary>
    Public ReadOnly Property MeanTemp() As Single()
        Get
            Return fMtemp
        End Get
    End Property

    ''' <summary>
    ''' Likewise returns sMTStat from the live call, not sMTStatus.
    ''' </summary>
    Public ReadOnly Property MTStatus() As Short()
        Get
            Return sMTStat
        End Get
    End Property
    Public ReadOnly Property Pressure() As Single()
        Get
            Return fPressure
        End Get
    End Property

    Public ReadOnly Property PRStatus() As Short()
        Get
            Return sPRStat
        End Get
    End Property
#End Region

#Region "Draft Arrays"
    ''' <summary>
    ''' Draft arrays are sized by the online draft count and requested on every pass, whether or not
    ''' any drafts were found.
    ''' </summary>
    Public ReadOnly Property DraftCode() As String()
        Get
            Return strDraftCode
        End Get
    End Property
    Public ReadOnly Property Drafts() As Single()
        Get
            Return fDrafts
        End Get
    End Property

    Public ReadOnly Property DraftCorrs() As Single()
        Get
            Return fDraftCorrs
        End Get
    End Property

    Public ReadOnly Property DraftStats() As Short()
        Get
            Return sDraftStats
        End Get
    End Property
#End Region

#Region "Trim Heel properties"
    ''' <summary>
    ''' Trim and heel stay 0 until the first GetDraftData call, which comes two seconds after the
    ''' worker starts.
    ''' </summary>
    Public ReadOnly Property TTrim() As Single
        Get
            Return fTTrim
        End Get
    End Property
    Public ReadOnly Property TRStat() As Short
        Get
            Return sTRStat
        End Get
    End Property
    Public ReadOnly Property HHeel() As Single
        Get
            Return fHHeel
        End Get
    End Property
    Public ReadOnly Property HEStat() As Short
        Get
            Return sHEStat
        End Get
    End Property
#End Region

    Public ReadOnly Property Density() As Single()
        Get
            Return fDensity
        End Get
    End Property
    Public ReadOnly Property DEStatus() As Short()
        Get
            Return sDEStat
        End Get
    End Property
#Region "Ship Data properties"
    Public ReadOnly Property ShipName() As String
        Get
            Return strShipName
        End Get
    End Property
    Public ReadOnly Property HullNumber() As String
        Get
            Return strHullNumber
        End Get
    End Property
    Public ReadOnly Property ShipLength() As Single
        Get
            Return fShipLength
        End Get
    End Property
    Public ReadOnly Property ShipBreadth() As Single
        Get
            Return fShipBreadth
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the value from GetShipData or the last value set here.
    ''' </summary>
    Public Property SWDens() As Single
        Get
            Return fSWDens
        End Get
        Set(ByVal Value As Single)
            ' The field is updated before the online call, so if SetLRSWDData fails the getter
            ' already returns the new value when the exception is raised.
            fSWDens = Value
            Try
                ' Passes a fixed 1 as the second argument; a 0 status throws a wrapped exception.
                ret = oOnline.SetLRSWDData(fSWDens, 1)
                If ret = 0 Then Throw New Exception("An exception has occurred when Calling oOnline.SetLRSWDData")
            Catch ex As Exception
                Debug.Print(ex.ToString)
                Throw New Exception("Error when setting SWDData: " & ex.ToString)
            End Try
        End Set
    End Property
#End Region

    Public ReadOnly Property Speed() As Single()
        Get
            Return fSpeed
        End Get
    End Property

    ''' <summary>
    ''' The level alarm properties return arrays from the level detector group, sized by sNofLevelD
    ''' rather than the tank count.
    ''' </summary>
    Public ReadOnly Property HHLevel() As Single()
        Get
            Return fLHHAlarm
        End Get
    End Property

    Public ReadOnly Property HLevel() As Single()
        Get
            Return fLHAlarm
        End Get
    End Property
    ''' <summary>
    ''' The alarm percentage arrays are filled only by FillTankAuxData; the worker loop does not
    ''' refresh them.
    ''' </summary>
    Public ReadOnly Property HLevelPct() As Single()
        Get
            Return fHAlarmPct
        End Get
    End Property
    Public ReadOnly Property LLevel() As Single()
        Get
            Return fLLAlarm
        End Get
    End Property
    Public ReadOnly Property LLevelPct() As Single()
        Get
            Return fLAlarmPct
        End Get
    End Property
    Public ReadOnly Property LLLevel() As Single()
        Get
            Return fLLLAlarm
        End Get
    End Property
    Public ReadOnly Property THCorrOn() As Short
        Get
            Return sTHCorrOn
        End Get
    End Property
    Public ReadOnly Property LevelAlarm() As Short()
        Get
            Return sLAlarm
        End Get
    End Property
    Public ReadOnly Property LMin() As Single()
        Get
            Return fMin
        End Get
    End Property
    Public ReadOnly Property LMax() As Single()
        Get
            Return fMax
        End Get
    End Property
    ''' <summary>
    ''' Draft max values come from the draft detector group, sized by sNofDraftD.
    ''' </summary>
    Public ReadOnly Property DRMax() As Single()
        Get
            Return fDRMax
        End Get
    End Property
    Public ReadOnly Property LType() As Short()
        Get
            Return sType
        End Get
    End Property
    Public ReadOnly Property DEType() As Short()
        Get
            Return sDEType
        End Get
    End Property
    Public ReadOnly Property DRType() As Short()
        Get
            Return sDRType
        End Get
    End Property
    Public ReadOnly Property DRHLevel() As Single()
        Get
            Return fDRHAlarm
        End Get
    End Property
    Public ReadOnly Property DRAP_LCF() As Single()
        Get
            Return fDRAP_LCF
        End Get
    End Property
    Public ReadOnly Property DRCL_TCF() As Single()
        Get
            Return fDRCL_TCF
        End Get
    End Property
    Public ReadOnly Property DRAP_MP() As Single()
        Get
            Return fDRAP_MP
        End Get
    End Property
    Public ReadOnly Property DRCL_MP() As Single()
        Get
            Return fDRCL_MP
        End Get
    End Property
    Public ReadOnly Property LRef1() As Short()
        Get
            Return sLRef1
        End Get
    End Property
    Public ReadOnly Property LRef2() As Short()
        Get
            Return sLRef2
        End Get
    End Property
    Public ReadOnly Property PGain() As Single()
        Get
            Return fPGain
        End Get
    End Property
    Public ReadOnly Property POffset() As Single()
        Get
            Return fPOffset
        End Get
    End Property
    Public ReadOnly Property RGain() As Single()
        Get
            Return fRGain
        End Get
    End Property
    Public ReadOnly Property ROffset() As Single()
        Get
            Return fROffset
        End Get
    End Property
    Public ReadOnly Property DRRef() As Short()
        Get
            Return sDRRef
        End Get
    End Property
    Public ReadOnly Property DDRRef() As Short()
        Get
            Return sDDRRef
        End Get
    End Property
    Public ReadOnly Property LAP_MP() As Single()
        Get
            Return fAP_MP
        End Get
    End Property
    Public ReadOnly Property LCL_MP() As Single()
        Get
            Return fCL_MP
        End Get
    End Property
    Public ReadOnly Property LMeof1() As Single()
        Get
            Return fMeof1
        End Get
    End Property
    Public ReadOnly Property LMeof2() As Single()
        Get
            Return fMeof2
        End Get
    End Property

#Region "Sensor properties"
    Public ReadOnly Property PSensorName() As String()
        Get
            Return strPName
        End Get
    End Property

    Public ReadOnly Property RSensorName() As String()
        Get
            Return strRName
        End Get
    End Property

    Public ReadOnly Property PSensorInput() As Single()
        Get
            Return fPInput
        End Get
    End Property
    Public ReadOnly Property RSensorInput() As Single()
        Get
            Return fRInput
        End Get
    End Property
    Public ReadOnly Property RInn1() As Single()
        Get
            Return fRInn1
        End Get
    End Property
    Public ReadOnly Property ROut1() As Single()
        Get
            Return fROut1
        End Get
    End Property
    Public ReadOnly Property RInn2() As Single()
        Get
            Return fRInn2
        End Get
    End Property
    Public ReadOnly Property ROut2() As Single()
        Get
            Return fROut2
        End Get
    End Property
    Public ReadOnly Property RInn3() As Single()
        Get
            Return fRInn3
        End Get
    End Property
    Public ReadOnly Property ROut3() As Single()
        Get
            Return fROut3
        End Get
    End Property
    Public ReadOnly Property RInn4() As Single()
        Get
            Return fRInn4
        End Get
    End Property
    Public ReadOnly Property ROut4() As Single()
        Get
            Return fROut4
        End Get
    End Property
    Public ReadOnly Property RInn5() As Single()
        Get
            Return fRInn5
        End Get
    End Property
    Public ReadOnly Property ROut5() As Single()
        Get
            Return fROut5
        End Get
    End Property
    Public ReadOnly Property RInn6() As Single()
        Get
            Return fRInn6
        End Get
    End Property
    Public ReadOnly Property ROut6() As Single()
        Get
            Return fROut6
        End Get
    End Property
    Public ReadOnly Property PInn1() As Single()
        Get
            Return fPInn1
        End Get
    End Property
    Public ReadOnly Property POut1() As Single()
        Get
            Return fPOut1
        End Get
    End Property
    Public ReadOnly Property PInn2() As Single()
        Get
            Return fPInn2
        End Get
    End Property
    Public ReadOnly Property POut2() As Single()
        Get
            Return fPOut2
        End Get
    End Property
    Public ReadOnly Property PInn3() As Single()
        Get
            Return fPInn3
        End Get
    End Property
    Public ReadOnly Property POut3() As Single()
        Get
            Return fPOut3
        End Get
    End Property
    Public ReadOnly Property PInn4() As Single()
        Get
            Return fPInn4
        End Get
    End Property
    Public ReadOnly Property POut4() As Single()
        Get
            Return fPOut4
        End Get
    End Property
    Public ReadOnly Property PInn5() As Single()
        Get
            Return fPInn5
        End Get
    End Property
    Public ReadOnly Property POut5() As Single()
        Get
            Return fPOut5
        End Get
    End Property
    Public ReadOnly Property PInn6() As Single()
        Get
            Return fPInn6
        End Get
    End Property
    Public ReadOnly Property POut6() As Single()
        Get
            Return fPOut6
        End Get
    End Property
#End Region
#Region "ComFail"
    ''' <summary>
    ''' -1 when the last successful alarm check found a failure code, 0 otherwise; a failed check
    ''' keeps the previous value.
    ''' </summary>
    Public ReadOnly Property ComFail() As Short
        Get
            Return sComfail
        End Get
    End Property

#End Region
#End Region

    ''' <summary>
    ''' Runs the refresh loop on the background thread. Each data group has its own Try, so a failed
    ''' call is only printed and the remaining groups still refresh in that pass. Drafts are
    ''' requested on every pass; the other groups only when their count is above 0.
    ''' </summary>
    Public Sub WorkThreadFunction()
        ' No data is requested during the first two seconds, so arrays read before then hold the
        ' zeros that ReDim left.
        Threading.Thread.Sleep(2000)

        Do

            'Drafts 
            Try

                ' Receives the arrays sized in FillDraftArrays along with the trim and heel
                ' fields.
                ret = oOnline.GetDraftData(strDraftCode, fDrafts, fDraftCorrs, sDraftStats, fTTrim, sTRStat, fHHeel, sHEStat)
                If ret = 0 Then Throw New Exception("An exception has occurred Calling oOnline.GetDraftData")
            Catch ex As Exception
                Debug.Print(ex.ToString)
            End Try


            ' sNofTanks was set by getNoOfTanks in FillTankArrays and is not re-read in the loop,
            ' so a new tank count takes effect only after getNoOfTanks is read again.
            If sNofTanks > 0 Then
                'Tanks
                Try
                    ' Tank configuration is requested every pass alongside the live data, not only
                    ' once at startup.
                    ret = oKSLData.GetTankCData(strTankCode, strTName, sLRef, sPRef, sDRef, sTHRef, sTMRef, sTLRef, strCrgCat, fDeV15C, fAP_LCF, fCL_TCF, sVTRef, fVVolume, fMaxVolume, fMeanTemp, sMTStatus)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetTankCData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try
                Try
                    ' Live readings and their status arrays for every tank in one call.
                    ret = oOnline.GetTankData3(strTCode, fUllage, fUllCorr, sULStat, fInnage, fInnCorr, sINStat, fVolume, sVOStat, fDensity, sDEStat, fTempH, sTHStat, fTempM, sTMStat, fTempL, sTLStat, fMtemp, sMTStat, fPressure, sPRStat, fFlowRate, sFRStat)
                    If ret = 0 Then Throw New Exception("An exception has occurred Calling oOnline.GetTankData3")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try

            End If

            'Level

            If sNofLevelD > 0 Then
                ' Level detector data, gated by the ship-data count sNofLevelD.
                Try
                    ret = oKSLData.GetLevelDData(sLRef1, sLRef2, sType, fKLevel, fULevel, fFLevel, fLevel, fSpeed, fTime, fMin, fMax, sLStatus, sLAlarm, fLHHAlarm, fLHAlarm, fLLLAlarm, fLLAlarm, fAP_MP, fCL_MP, fMeof1, fMeof2)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetLevelDData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try

                'Density  
            End If
            If sNofDensD > 0 Then
                Try
                    ret = oKSLData.GetDensDData(sDERef1, sDERef2, sDEType, fDEDens, fDEMin, fDEMax, sDEStatus, sDEAlarm, fDEHAlarm, fDELAlarm, fDEActHight, fDEMeof1, fDEMeof2)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetDensDData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try
            End If

            'DraftC

            If sNofDraftC > 0 Then
                ' Draft configuration data, gated by sNofDraftC.
                Try
                    ret = oKSLData.GetDraftCData(strDDraftCode, strDRName, sDDRRef, fDRAP_LCF, fDRCL_TCF)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetDraftCData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try
            End If

            'DraftD
            If sNofDraftD > 0 Then
                ' Draft detector data, gated by sNofDraftD.
                Try
                    ret = oKSLData.GetDraftDData(sDRRef, sDRType, fKDraft, fUDraft, fFDraft, fDraft, fDRSpeed, fDRTime, fDRMin, fDRMax, sDRStatus, sDRAlarm, fDRHHAlarm, fDRHAlarm, fDRLLAlarm, fDRLAlarm, fDRAP_MP, fDRCL_MP, fDRMeof)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetDraftDData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try
            End If

            'PressS
            If sNofPressS > 0 Then
                Try
                    ret = oKSLData.GetPressSData(strPName, fPInput, fPPress, fPInn1, fPOut1, fPInn2, fPOut2, fPInn3, fPOut3, fPInn4, fPOut4, fPInn5, fPOut5, fPInn6, fPOut6, fPGain, fPOffset, sPVented, sPDAUType, strPDAU, sPChannel, sPStatus)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetPressSData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try
            End If

            'RadarS
            If sNofRadarS > 0 Then
                Try
                    ret = oKSLData.GetRadarSData(strRName, fRInput, fRLevel, fRInn1, fROut1, fRInn2, fROut2, fRInn3, fROut3, fRInn4, fROut4, fRInn5, fROut5, fRInn6, fROut6, fRGain, fROffset, sRDAUType, strRDAU, sRChannel, sRStatus)
                    If ret = 0 Then Throw New Exception("An exception has occurred when Calling oKSLData.GetRadarSData")
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try
            End If


            ' Derives the communication-failure flag from the alarm list text.
            Try
                ' GetAlarmList throws on a 0 status; that lands in the Catch below and leaves
                ' sComfail unchanged.
                Dim strAlarmList As String = GetAlarmList()
                Dim communicationFailure As Boolean = False
                ' InStrRev gives the 1-based position of the last match, so equality with Len - 1
                ' means the list ends in the code: "A1,RS" has length 5 and its last "RS" starts
                ' at 4. An empty list gives 0 against -1, so no match.
                If InStrRev(strAlarmList, "RS") = Len(strAlarmList) - 1 Then communicationFailure = True
                If InStrRev(strAlarmList, "PS") = Len(strAlarmList) - 1 Then communicationFailure = True
                If InStrRev(strAlarmList, "TS") = Len(strAlarmList) - 1 Then communicationFailure = True

                ' A nonzero position converts to True, so "RS," "PS," or "TS," anywhere in the
                ' list also sets the flag; with the checks above, each code counts as the final
                ' entry or before a comma.
                If InStrRev(strAlarmList, "RS,") Then communicationFailure = True
                If InStrRev(strAlarmList, "PS,") Then communicationFailure = True
                If InStrRev(strAlarmList, "TS,") Then communicationFailure = True

                ' CShort of a Boolean gives -1 for True and 0 for False.
                sComfail = CShort(communicationFailure)
            Catch ex As Exception

                Debug.Print(ex.ToString)
            End Try

            ' One second between passes, so a full cycle is one second plus the time taken by all
            ' the COM calls.
            Threading.Thread.Sleep(1000)
        Loop While doWork

        ' Reached only once doWork is false; clears the thread reference.
        ksl_thread = Nothing
    End Sub
End Class
