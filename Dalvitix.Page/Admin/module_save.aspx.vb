' Handles the module edit form post. It loads the module named by the id field, or creates one
' when the id is 0, then copies the posted fields onto it. It stores the module, rebuilds that
' module's cached output and redirects back. Before anything is stored, the IdName is lowercased.
' It is replaced with a random m-prefixed name when it is empty, taken by another module, or
' reserved.
Imports Dalvitix.Common
Imports Dalvitix.Core
Namespace Admin
Public Class Module_Save
    Inherits BasePage
   
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Call System_Initialize()

        Call CheckLogin(True)

        Dim md As [Module]
        Dim mdlist As ModuleList

        Dim deltags = New List(Of Tag)

        context.Session.Item("succeedtip") = "模块已保存"

        md = Nothing
        If Not IsNothing(context.Request.Form.GetValues("id")) Then
            Dim mdid As Integer = context.Request.Form("id")
            ' An empty or zero id converts to 0, which equals Nothing for an Integer, so the post
            ' creates a new module.
            If mdid = Nothing Then
                md = Me.Container.NewModule
            Else
                md = Me.Container.GetModuleList.Load(mdid)
            End If
        End If

        If Not IsNothing(context.Request.Form.GetValues("name")) Then _
                md.Name = Trim(context.Request.Form("name"))
            
        If Not IsNothing(context.Request.Form.GetValues("intro")) Then _
                md.Intro = Trim(context.Request.Form("intro"))
            
        If Not IsNothing(context.Request.Form.GetValues("idname")) Then
            md.IdName = Trim(context.Request.Form("idname"))
            md.IdName = md.IdName.ToLower
        End If
            
        If String.IsNullOrEmpty(md.IdName) Then md.IdName = "m" & Functions.Current.GetRndName

        mdlist = Me.Container.GetModuleList

        With mdlist
            ' The list query filters modules by IdName. Any match with a different ID counts as
            ' taken, while a match on this same module keeps its name.
            If .List(New String() {"IdName"}, New Object() {String.Copy(md.IdName)}) Then
                '查找是否此英文名的模块，如果有，则更名
                Dim idNameTaken As Boolean = False
                For Each m As [Module] In mdlist.Items
                    If m.ID <> md.ID Then
                        idNameTaken = True
                        Exit For
                    End If
                Next
                If idNameTaken Then md.IdName = "m" & Functions.Current.GetRndName
            End If
        End With

        '英文名不能为系统保留字，目前保留"blog","post","widget"
        If String.Compare(md.IdName.ToLower, "blog") = 0 Then md.IdName = "m" & Functions.Current.GetRndName
        If String.Compare(md.IdName.ToLower, "post") = 0 Then md.IdName = "m" & Functions.Current.GetRndName
        If String.Compare(md.IdName.ToLower, "widget") = 0 Then md.IdName = "m" & Functions.Current.GetRndName

        If Not IsNothing(context.Request.Form.GetValues("order")) Then _
                md.Order = Trim(context.Request.Form("order"))
            
        If Not IsNothing(context.Request.Form.GetValues("widgets")) Then
            ' A widgets value of 0 clears every sidebar bit. A value of 1 sums the comma-separated
            ' checked values, so "1,4" gives Widget 5.
            If CInt(Trim(context.Request.Form("widgets"))) = 0 Then md.Widget = Nothing
            If CInt(Trim(context.Request.Form("widgets"))) = 1 AndAlso _
                    Not IsNothing(context.Request.Form.GetValues("widget")) Then
                Dim widget As Integer = Nothing
                For Each str As String In context.Request.Form("widget").Split(","c)
                    widget += CInt(str)
                Next
                md.Widget = widget
            End If
        End If
        ' Checkboxes are posted only when ticked, so a missing field sets the flag to False.
        If Not IsNothing(context.Request.Form.GetValues("ishidden")) Then _
            md.IsHidden = True Else md.IsHidden = False
        If Not IsNothing(context.Request.Form.GetValues("ishidetitle")) Then _
            md.IsHideTitle = True Else md.IsHideTitle = False

        ' Enum.Parse throws on a name that is not in ModuleType.
        If Not IsNothing(context.Request.Form.GetValues("type")) Then _
                md.Type = [Enum].Parse(GetType(ModuleType), context.Request.Form("type"))

        Me.Container.GetModuleList.InsertorUpdate(md) '保存模块

        ' Only a stored module with a positive ID has its output rebuilt and saved.
        If md.ID > 0 Then
            Me.SaveModules(Me.BuildModules(New Guid() {md.GUID}))
        End If

        ' Redirect with True ends the response, so System_Terminate has to run before it.
        Call System_Terminate()

        context.Response.Redirect(Referrer("module_list.aspx"), True)

    End Sub
   
End Class
End Namespace
