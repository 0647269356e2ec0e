Partial Public Class LLRPControl

    Partial Public Class TagActivity
        Public Sub New(Tag As RenleTro.RFID.EPCglobal.TDS.EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList, UserMem As ArrayList)
            ' TryCast gives Nothing instead of throwing when Tag is Nothing or is not an
            ' EPCEncoding, so EPCTag may be Nothing and must be checked before use.
            EPCTag = TryCast(Tag, RenleTro.RFID.EPCglobal.TDS.EPCEncoding)
            Antenna = Ant
            Me.RSSI = RSSI
            ' Both ArrayLists are kept by reference, so later changes the caller makes to them
            ' show through here.
            Me.SerializedTID = SerializedTID
            Me.UserMem = UserMem
        End Sub
    End Class

    Partial Public Class TagData
        Public Sub New(Tag As RenleTro.RFID.EPCglobal.TDS.EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList, UserMemory As ArrayList)
            ' As in TagActivity, a Tag that is not an EPCEncoding leaves EPCTag Nothing rather
            ' than raising an error.
            EPCTag = TryCast(Tag, RenleTro.RFID.EPCglobal.TDS.EPCEncoding)
            Antenna = Ant
            Me.RSSI = RSSI
            Me.SerializedTID = SerializedTID
            Me.UserMemory = UserMemory
        End Sub
    End Class

End Class
