' Serves a file named by the file_folder and file_name query values from under App_Data, writing
' an error text if the resolved path lies outside App_Data or the helper returns False.
Imports System.IO

' <summary>
' 下载文件的页面
' </summary>
Partial Public Class Inventory_DownloadFile
    Inherits System.Web.UI.Page

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property
    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Page.Response.Clear()
        ' GetFullPath collapses any ".." segments, so the check below sees the real target.
        Dim file_url As String = Path.GetFullPath(Server.MapPath("~/App_Data/" + Request.QueryString("file_folder") + "/" + Request.QueryString("file_name")))

        ' The trailing separator makes a sibling folder such as App_Data2 fail the prefix check.
        Dim data_root As String = Server.MapPath("~/App_Data").TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim downloaded As Boolean = False
        If file_url.StartsWith(data_root, StringComparison.OrdinalIgnoreCase) Then
            downloaded = CLRUtility.Utilitys.ResponseDownloadFile(Me.Page.Request, Me.Page.Response, Request.QueryString("file_name"), file_url, 1024000L)
        End If

        ' This is also reached when the path check fails, since downloaded stays False.
        If downloaded = False Then
            Response.Write("Downloading Error!")
        End If

        Me.Page.Response.End()
    End Sub

End Class
