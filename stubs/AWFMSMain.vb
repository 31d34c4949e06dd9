' Stand-in for the maker's AWFMSMain library, which cannot be had here: only the types and members
' that Fennoza.SysInterface uses. Business objects load and save the row of the table of their name (SysDBObject).
Namespace Global.Fennoza.AWFMSMain

    Public Enum FMSTraceEventType
        已收货
        已上站
        已到达
        已回复
    End Enum

End Namespace
