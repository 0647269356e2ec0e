Partial Public Class Zenvilix128

    ''' <summary>
    ''' A SingleItem tag carrying IdType and UnitId; a value out of its field's range raises
    ''' EPCFieldOutOfRangeException, as the field setters do.
    ''' </summary>
    Public Sub New(ByVal IdType As Integer, ByVal UnitId As Integer)
        MyBase.New
        InitMelleLioTag(NumBits, Zenvilix128.FilterValueToGen2PC(FilterValues.SingleItem), New UShort(NumBits \ 16 - 1) {})
        ' The setters' own calls, taking the Integer as it is, so a value too wide for Short raises the same way.
        MyBase.SetEPCField("Id Type", 36, 30, MinIDType, MaxIDType, IdType)
        MyBase.SetEPCField("Unit Id", 29, 0, MinUnitId, MaxUnitId, UnitId)
    End Sub

End Class
