' Stand-in for the maker's AWFMSMain library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWFMSMain

    ''' <summary>Event of a trace (TrkTrace.CurrOBLStatus / CurrCBLStatus): the car-bill status the step reaches
    ''' (SysConst list 8000000); a reply changes no status.</summary>
    Public Enum FMSTraceEventType
        已收货 = 30
        已上站 = 50
        已到达 = 80
        已回复 = 0
    End Enum

End Namespace
