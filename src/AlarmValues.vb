''' <summary>
''' Tank-keyed records carry a pair of values suffixed 1 and 2; the draft-keyed counterpart, SDRW
''' here, carries a single value.
''' </summary>
Public Class SDW
    Public tankId As Integer
    Public rawInput1 As Single
    Public rawInput2 As Single
End Class

Public Class SDRW
    Public draftId As Integer
    Public rawInput As Single
End Class

Public Class SDF
    Public tankId As Integer
    Public offset1 As Single
    Public offset2 As Single
End Class

Public Class SDRF
    Public draftId As Integer
    Public offset As Single
End Class

Public Class SDG
    Public tankId As Integer
    Public gain1 As Single
    Public gain2 As Single
End Class

Public Class SDRG
    Public draftId As Integer
    Public gain As Single
End Class

Public Class SDMO
    Public tankId As Integer
    Public mechoff1 As Single
    Public mechoff2 As Single
End Class

Public Class SDRMO
    Public draftId As Integer
    Public mechoff As Single
End Class

Public Class SDRCF
    Public draftId As Integer
    Public AP_LCF As Single
    Public CL_TCF As Single
End Class

Public Class SDRMP
    Public draftId As Integer
    Public AP_MP As Single
    Public CL_MP As Single
End Class

''' <summary>
''' Two separate sets, A and B, of six x/y points each. LDRLT below holds a single set of six for a
''' draft.
''' </summary>
Public Class LDLT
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

Public Class LDRLT
    Public draftId As Integer
    Public x1 As Single
    Public y1 As Single
    Public x2 As Single
    Public y2 As Single
    Public x3 As Single
    Public y3 As Single
    Public x4 As Single
    Public y4 As Single
    Public x5 As Single
    Public y5 As Single
    Public x6 As Single
    Public y6 As Single
End Class

Public Class KTD
    Public TankCode As String
    Public TName As String
    Public Volume As Single
    Public VOStatus As Integer
    Public UllageCorr As Single
    Public InnageCorr As Single
    Public MeanTemp As Single
    Public MTStatus As Integer
    Public Density As Single
    Public DEStatus As Integer
    Public Pressure As Single
    Public PRStatus As Integer


    ''' <summary>
    ''' Returns every field quoted and comma-separated. For example, TankCode "T1", TName "Fore" and
    ''' UllageCorr 0.5 give "'T1','Fore','0.5',...". Numbers use the current culture's formatting.
    ''' </summary>
    Public Overrides Function ToString() As String
        'this procedure will display the Contents
        '       of all members at once in string format for easy reading
        Dim s As String

        ' TankCode and TName must be set, because calling ToString on Nothing throws.
        s = "'" & TankCode.ToString
        s += "','" & TName.ToString
        ' This order is not the declaration order: the two corrections come before Volume.
        ' allMember must list the names in exactly this order.
        s += "','" & UllageCorr.ToString
        s += "','" & InnageCorr.ToString
        s += "','" & Volume.ToString
        s += "','" & VOStatus.ToString
        s += "','" & MeanTemp.ToString
        s += "','" & MTStatus.ToString
        s += "','" & Density.ToString
        s += "','" & DEStatus.ToString
        s += "','" & Pressure.ToString
        s += "','" & PRStatus.ToString
        s += "'"

        Return s
    End Function
    ''' <summary>
    ''' Gives the names for the values from ToString, position for position. A field added to one
    ''' must be added to the other at the same place.
    ''' </summary>
    Public Function allMember() As String
        'this procedure will display the names
        '       of all members at once in string format for easy reading
        Dim s As String

        s = "TankCode"
        s += ", TName"
        s += ", UllageCorr"
        s += ", InnageCorr"
        s += ", Volume"
        s += ", VOStatus"
        s += ", MeanTemp"
        s += ", MTStatus"
        s += ", Density"
        s += ", DEStatus"
        s += ", Pressure"
        s += ", PRStatus"

        Return s
    End Function
End Class

Public Class MDO
    Public moteId As Integer
    Public moteMac As String
    Public moteDigOutAdress As Integer
    Public moteDigOutValue As Integer
End Class

Public Class LSHD
    Public name As String
    Public hullNumber As String
    Public length As Single
    Public breadth As Single
    Public nOfTanks As Integer
    Public nOfDrafts As Integer
    Public vesselType As Integer
    Public orderNrKsa As String
End Class

Public Class LTSD
    Public tankId As Integer
    Public level As Single
    Public volume As Single
    Public speed As Single
    Public meanTemp As Single
    Public levelAlarm As Integer
End Class

''' <summary>
''' Has no id field, unlike the other tank and draft records.
''' </summary>
Public Class LDSD
    Public aft As Single
    Public fwd As Single
    Public port As Single
    Public stbd As Single
    Public trim As Single
    Public heel As Single

End Class

Public Class LTTD
    Public tankId As Integer
    Public tankCode As String
    Public tankName As String
    Public liquidType As Integer
    Public maxLevel As Single
    Public maxVolume As Single
    Public highLevel As Single
    Public highLevelPct As Single
    Public highHighLevel As Single
    Public lowLevel As Single
    Public lowLevelPct As Single
    Public lowLowLevel As Single
    Public density As Single
    Public doubleMeasuring As Integer
    Public densityMeasuring As Integer
    Public AP_LCF As Single
    Public CL_TCF As Single
    Public trimHeelCorrectedValues As Integer
    Public temperature As Single


End Class

Public Class LDTD
    Public draftId As Integer
    Public draftCode As String
    Public maxLevel As Single
    Public highLevel As Single
    Public marksAP_LCF As Single
    Public marksCL_TCF As Single
    Public draftAP_MP As Single
    Public draftCL_MP As Single
    Public rawData As Single
    Public sensorGain As Single
    Public sensorOffset As Single
End Class
''' <summary>
''' Each per-sensor field comes as a 1/2 pair matching sensorName1 and sensorName2.
''' </summary>
Public Class LMPD
    Public tankId As Integer
    Public sensorName1 As String
    Public sensorName2 As String
    Public AP_MP As Single
    Public CL_MP As Single
    Public mechOffset1 As Single
    Public mechOffset2 As Single
    Public distanceBetweenPipes As Single
    Public rawData1 As Single
    Public rawData2 As Single
    Public sensorGain1 As Single
    Public sensorGain2 As Single
    Public sensorOffset1 As Single
    Public sensorOffset2 As Single
End Class

Public Class MCD
    Public Control As Integer

End Class
