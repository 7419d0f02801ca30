' Helpers that PromoReport creates but does not call yet.
Namespace GlobalFunctions

    Public Class MyDateTime
    End Class

    Public Class FormatText
    End Class

End Namespace
