Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Permissions

Imports MilaTia.Utilities

''' <summary>
''' Control that can be used to display an image in a page.
''' </summary>
<CLSCompliant(True)> _
<AspNetHostingPermission(Security.Permissions.SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal), _
AspNetHostingPermission(Security.Permissions.SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal), _
ToolboxData("<{0}:DisplayImageControl runat=""server""> </{0}:DisplayImageControl>"), _
System.ComponentModel.LicenseProvider(GetType(LicenseProvider))> _
Public NotInheritable Class DisplayImageControl
    Inherits CompositeControl

    Public Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(DisplayImageControl), Me)
    End Sub

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)

        ' A missing StockID converts to 0, which skips the image write, so the page renders as
        ' usual.
        Dim stockID As Integer = CInt(Page.Request.QueryString("StockID"))
        Dim buffer As Byte()
        ' Zero or negative IDs, IDs with no stock record, and images with no bytes, leave the
        ' response untouched.
        If stockID > 0 Then
            buffer = MilaTia.MerchandiseVend.Stock.GetStockImage(stockID)
            If buffer IsNot Nothing AndAlso buffer.Length > 0 Then
                ' Clear drops any markup buffered so far, so the body holds only the image bytes.
                Page.Response.Clear()
                Page.Response.Expires = 0
                Page.Response.Cache.SetNoStore()
                Page.Response.AppendHeader("Pragma", "no-cache")
                Page.Response.BinaryWrite(buffer)
                Page.Response.Flush()
                ' Ending the response here keeps the page's markup from following the image bytes.
                Page.Response.End()
            End If
        End If

    End Sub

    Protected Overrides Sub CreateChildControls()

        Me.Controls.Clear()
        ' Only the designer gets a child; at run time no child controls are rendered.
        If Me.DesignMode Then
            Dim label As New Label()
            label.Text = "Display Image Control"
            Me.Controls.Add(label)
        End If

    End Sub

End Class
