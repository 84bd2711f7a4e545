''' <summary>
''' Defines plain classes of public fields that carry values keyed by tankId, id or registerId, plus
''' a few keyed by tcmId. Most have no methods, so each field holds the language default (zero or
''' Nothing) until a caller assigns it. TCM, TLD, TRM, TSD and VRD each add a ToString override and
''' an allMember function that must stay in step. ToString writes every field as a single-quoted
''' value in declaration order, joined by commas, and allMember returns the field names in that same
''' order, so the two strings pair up by position. Adding, removing or reordering a field in one of
''' these classes means editing both methods together.
''' </summary>
Public Class SLA
    Public tankId As Integer
    Public HA As Single
    Public LA As Single
End Class
''' <summary>
''' Has the same shape as SLA (a tankId and two Single values with a P suffix), but no code here
''' links the two classes, so any pairing by tankId is left to callers.
''' </summary>
Public Class SLAP
    Public tankId As Integer
    Public HAP As Single
    Public LAP As Single
End Class
Public Class SDV
    Public tankId As Integer
    Public density As Single
End Class
''' <summary>
''' Holds twelve x/y pairs of Single values, six suffixed A and six suffixed B, as separate fields
''' rather than arrays, so any code that reads or fills them must name each field; unassigned pairs
''' stay at 0.
''' </summary>
Public Class LLLT
    Public tankId As Integer
    Public x1A As Single
    Public y1A As Single
    Public x2A As Single
    Public y2A As Single
    Public x3A As Single
    Public y3A As Single
    Public x4A As Single
    Public y4A As Single
    Public x5A As Single
    Public y5A As Single
    Public x6A As Single
    Public y6A As Single
    Public x1B As Single
    Public y1B As Single
    Public x2B As Single
    Public y2B As Single
    Public x3B As Single
    Public y3B As Single
    Public x4B As Single
    Public y4B As Single
    Public x5B As Single
    Public y5B As Single
    Public x6B As Single
    Public y6B As Single
End Class
''' <summary>
''' SLF, SLG and SLMO share one shape: a tankId and two Single values numbered 1 and 2.
''' </summary>
Public Class SLF
    Public tankId As Integer
    Public offset1 As Single
    Public offset2 As Single
End Class
Public Class SLG
    Public tankId As Integer
    Public gain1 As Single
    Public gain2 As Single
End Class
Public Class SLMO
    Public tankId As Integer
    Public mechoff1 As Single
    Public mechoff2 As Single
End Class
Public Class SLMP
    Public tankId As Integer
    Public AP_MP As Single
    Public CL_MP As Single
End Class
Public Class SLW
    Public tankId As Integer
    Public rawInput1 As Single
    Public rawInput2 As Single
End Class
''' <summary>
''' Mixes Single readings with Integer settings; the timing fields have no unit shown here, and
''' plcId and startAddrPLC are plain integers with no range check.
''' </summary>
Public Class SMGP
    Public id As Integer
    Public type As Integer
    Public subType As Integer
    Public gain As Single
    Public offset As Single
    Public discPress As Single
    Public suctPress As Single
    Public temp1 As Single
    Public temp2 As Single
    Public temp3 As Single
    Public rpm As Single
    Public timeOut1 As Integer
    Public timeOut2 As Integer
    Public startTime As Integer
    Public stopTime As Integer
    Public timeConst As Integer
    Public status As Integer
    Public command As Integer
    Public plcId As Integer
    Public startAddrPLC As Integer
End Class
Public Class SMRP
    Public id As Integer
    Public setPoint As Single
    Public command As Integer
End Class
Public Class SMRV
    Public id As Integer
    Public setPos As Single
    Public command As Integer
End Class
Public Class SMSP
    Public id As Integer
    Public type As Integer
    Public subType As Integer
    Public errorTimeout As Integer
    Public gainGeneral As Single
    Public offsetGeneral As Single
    Public emeStopHwAddr As Integer
    Public setRevsHwAddr As Integer
    Public increaseHwAddr As Integer
    Public decreaseHwAddr As Integer
    Public getRevsHwAddr As Integer
    Public localRemHwAddr As Integer
    Public startHwAddr As Integer
    Public stopHwAddr As Integer
    Public getPressOutlHwAddr As Integer
    Public getPressInlHwAddr As Integer
    Public PIDGain As Single
    Public PIDIntegration As Single
    Public PIDDerivation As Single
    Public startedHwAddr As Integer
    Public stoppedHwAddr As Integer
End Class
Public Class SMSV
    Public id As Integer
    Public type As Integer
    Public subType As Integer
    Public errorTimeout As Integer
    Public settlingTimeOpen As Integer
    Public settlingTimeClose As Integer
    Public gain As Single
    Public offset As Single
    Public openTime As Integer
    Public closeTime As Integer
    Public lsOpenHwAddr As Integer
    Public lsCloseHwAddr As Integer
    Public getPositionHwAddr As Integer
    Public solOpenHwAddr As Integer
    Public solCloseHwAddr As Integer
    Public setPositionHwAddr As Integer
End Class
''' <summary>
''' Because value is UInt16, it holds only 0 to 65535, and converting an Integer outside that range
''' throws OverflowException unless integer overflow checks are turned off.
''' </summary>
Public Class SMV1
    Public registerId As Integer
    Public value As UInt16
End Class
Public Class SPSD
    Public id As Integer
    Public actualRevs As Single
    Public actualOPres As Single
    Public actualIPres As Single
    Public status As Integer
End Class
Public Class STCF
    Public tankId As Integer
    Public AP_LCF As Single
    Public CL_TCF As Single
End Class
Public Class SVSD
    Public id As Integer
    Public actualPos As Single
    Public status As Integer
End Class
''' <summary>
''' Holds one Single value with no key, unlike the tank-, id- and register-keyed classes above.
''' </summary>
Public Class SWD
    Public SWDensity As Single
End Class


Public Class TCM
    Public tcmId As Integer
    Public pitch As Integer
    Public speed As Integer
    Public timeSet As Integer
    Public cargoAfter As Integer
    Public cargoBefore As Integer
    Public washMedia As Integer
    Public angleMax As Integer
    Public angleMin As Integer
    Public isSet As Integer

    ''' <summary>
    ''' Builds the value list by repeated concatenation, opening with a quote and joining each later
    ''' field with ',' so every value ends up wrapped; e.g. tcmId 3, pitch 10 and all other fields 0
    ''' give '3','10','0','0','0','0','0','0','0','0'. All ten fields are Integer, so no quote
    ''' escaping is needed.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = "'" & tcmId.ToString
        result = result & "','" & pitch.ToString
        result = result & "','" & speed.ToString
        result = result & "','" & timeSet.ToString
        result = result & "','" & cargoAfter.ToString
        result = result & "','" & cargoBefore.ToString
        result = result & "','" & washMedia.ToString
        result = result & "','" & angleMax.ToString
        result = result & "','" & angleMin.ToString
        result = result & "','" & isSet.ToString
        ' Closes the last value's quote; without it the final field would be left open.
        result = result & "'"
        Return result
    End Function

    ''' <summary>
    ''' Returns the ten field names separated by ", " in exactly the order ToString emits their
    ''' values, starting with tcmId and ending with isSet.
    ''' </summary>
    Public Function allMember() As String
        Dim result As String = "tcmId"
        result = result & ", pitch"
        result = result & ", speed"
        result = result & ", timeSet"
        result = result & ", cargoAfter"
        result = result & ", cargoBefore"
        result = result & ", washMedia"
        result = result & ", angleMax"
        result = result & ", angleMin"
        result = result & ", isSet"
        Return result
    End Function

End Class

''' <summary>
''' moteMac is a String and starts as Nothing until assigned; the five numbered Single fields have
''' no unit shown here.
''' </summary>
Public Class MRD
    Public moteId As Integer
    Public moteMac As String
    Public moteTemp As Single
    Public moteAna1 As Single
    Public moteAna2 As Single
    Public moteAna3 As Single
    Public moteAna4 As Single
    Public moteAna5 As Single
End Class
''' <summary>
''' Carries three Integer fields that also appear in TSD and TCM.
''' </summary>
Public Class TLD
    Public tcmId As Integer
    Public progress As Integer
    Public timeSet As Integer

    ''' <summary>
    ''' Follows the same pattern as TCM with three fields; e.g. tcmId 5, progress 40 and timeSet 60
    ''' give '5','40','60'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = "'" & tcmId.ToString
        result = result & "','" & progress.ToString
        result = result & "','" & timeSet.ToString
        result = result & "'"
        Return result
    End Function

    ''' <summary>
    ''' Lists tcmId, progress and timeSet in the order ToString writes their values.
    ''' </summary>
    Public Function allMember() As String
        Dim result As String = "tcmId"
        result = result & ", progress"
        result = result & ", timeSet"
        Return result
    End Function
End Class
''' <summary>
''' Shares the moteMac field name with MRD; nothing in this code connects the two classes.
''' </summary>
Public Class TMMAC
    Public tcmId As Integer
    Public moteMac As String
End Class
Public Class TRM
    Public tcmId As Integer
    Public offlineTCM As Integer
    Public offlineRpm As Integer
    Public offlineRpmAvg As Integer

    ''' <summary>
    ''' Renders the four Integer fields as quoted values in declaration order; e.g. 2, 1, 0, 0 gives
    ''' '2','1','0','0'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = "'" & tcmId.ToString
        result = result & "','" & offlineTCM.ToString
        result = result & "','" & offlineRpm.ToString
        result = result & "','" & offlineRpmAvg.ToString
        result = result & "'"
        Return result
    End Function

    ''' <summary>
    ''' Must list the names in the same order ToString uses, so position n here names value n there.
    ''' </summary>
    Public Function allMember() As String
        Dim result As String = "tcmId"
        result = result & ", offlineTCM"
        result = result & ", offlineRpm"
        result = result & ", offlineRpmAvg"
        Return result
    End Function
End Class
Public Class TSD
    Public tcmId As Integer
    Public progress As Integer
    Public timeRun As Integer
    Public isRunning As Integer
    Public rpm As Integer
    Public timeBegin As String
    Public currentAngle As Integer
    Public cleaningTime As Integer
    Public isSet As Integer
    Public timeSet As Integer
    Public offlineTCM As Integer

    ''' <summary>
    ''' Writes eleven values in declaration order. Only timeBegin is a String, so it alone has each
    ''' single quote doubled, which keeps a value such as a'b from closing its quote early: it
    ''' becomes 'a''b'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = "'" & tcmId.ToString
        result = result & "','" & progress.ToString
        result = result & "','" & timeRun.ToString
        result = result & "','" & isRunning.ToString
        result = result & "','" & rpm.ToString
        ' timeBegin must be assigned before ToString runs: as a String field it starts as Nothing,
        ' and calling ToString on Nothing throws NullReferenceException.
        result = result & "','" & timeBegin.ToString.Replace("'", "''")
        result = result & "','" & currentAngle.ToString
        result = result & "','" & cleaningTime.ToString
        result = result & "','" & isSet.ToString
        result = result & "','" & timeSet.ToString
        result = result & "','" & offlineTCM.ToString
        result = result & "'"
        Return result
    End Function

    ''' <summary>
    ''' Names the eleven fields with timeBegin sixth, matching the position of its value in
    ''' ToString.
    ''' </summary>
    Public Function allMember() As String
        Dim result As String = "tcmId"
        result = result & ", progress"
        result = result & ", timeRun"
        result = result & ", isRunning"
        result = result & ", rpm"
        result = result & ", timeBegin"
        result = result & ", currentAngle"
        result = result & ", cleaningTime"
        result = result & ", isSet"
        result = result & ", timeSet"
        result = result & ", offlineTCM"
        Return result
    End Function

End Class
''' <summary>
''' Shares tcmId, progress, timeRun, timeBegin and cleaningTime with TSD, and the angle, timeSet,
''' cargo and washMedia fields with TCM, but in its own order, with angleMin before angleMax where
''' TCM lists angleMax first.
''' </summary>
Public Class VRD
    Public tcmId As Integer
    Public progress As Integer
    Public timeRun As Integer
    Public rpmAvg As Integer
    Public timeBegin As String
    Public cleaningTime As Integer
    Public angleMin As Integer
    Public angleMax As Integer
    Public timeSet As Integer
    Public cargoAfter As Integer
    Public cargoBefore As Integer
    Public washMedia As Integer

    ''' <summary>
    ''' Writes twelve values in declaration order, escaping timeBegin as TSD does and with the same
    ''' rule that timeBegin must not be Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = "'" & tcmId.ToString
        result = result & "','" & progress.ToString
        result = result & "','" & timeRun.ToString
        result = result & "','" & rpmAvg.ToString
        result = result & "','" & timeBegin.ToString.Replace("'", "''")
        result = result & "','" & cleaningTime.ToString
        result = result & "','" & angleMin.ToString
        result = result & "','" & angleMax.ToString
        result = result & "','" & timeSet.ToString
        result = result & "','" & cargoAfter.ToString
        result = result & "','" & cargoBefore.ToString
        result = result & "','" & washMedia.ToString
        result = result & " '"
        Return result
    End Function

    ''' <summary>
    ''' Lists twelve names; any field added to VRD must appear here at the same position as its
    ''' value in ToString.
    ''' </summary>
    Public Function allMember() As String
        Dim result As String = "tcmId"
        result = result & ", progress"
        result = result & ", timeRun"
        result = result & ", rpmAvg"
        result = result & ", timeBegin"
        result = result & ", cleaningTime"
        result = result & ", angleMin"
        result = result & ", angleMax"
        result = result & ", timeSet"
        result = result & ", cargoAfter"
        result = result & ", cargoBefore"
        result = result & ", washMedia"
        Return result
    End Function

End Class
