Imports System.Data
Imports System.Web.Script.Serialization
Imports Cylaza.Mediware.CAS.Core

' Answers the separation form's pickers: the entries of ?list= (component, type or rack) that begin with ?text=, as JSON.
Public Class SeperationLookup
    Implements IHttpHandler

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim dtList = (New BloodBankBLL).GetSeperationLookupList(context.Request("list"), context.Request("text"))
        context.Response.ContentType = "application/json"
        context.Response.Write(New JavaScriptSerializer().Serialize(
            From r As DataRow In dtList.Rows Select New With {.Code = r("Code"), .Name = r("Name"), .Days = r("Days")}))
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

End Class
