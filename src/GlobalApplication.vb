' The application class that the designer file's ApplicationInstance names. ASP.NET generates its
' own ASP.global_asax from Global.asax at run time; this empty one lets App.dll compile against it.
Namespace ASP
    Public Class global_asax
        Inherits HttpApplication
    End Class
End Namespace
