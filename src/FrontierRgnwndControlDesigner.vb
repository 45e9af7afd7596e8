Imports System.Windows.Forms.Design

''' <summary>
''' ParentControlDesigner accepts dropped controls. Enabling design mode on ContentPanel lets
''' designer drops land in the panel and serialize under "ContentPanel".
''' </summary>
Friend Class FrontierRgnwndControlDesigner
    Inherits ParentControlDesigner

    Public Overrides Sub Initialize(component As System.ComponentModel.IComponent)
        MyBase.Initialize(component)

        Dim rw As FrontierRgnwndControl = TryCast(component, FrontierRgnwndControl)
        If rw Is Nothing Then Return

        EnableDesignMode(rw.ContentPanel, "ContentPanel")
    End Sub

    Public Overrides ReadOnly Property SelectionRules() As System.Windows.Forms.Design.SelectionRules
        Get
            ' The balloon can be moved and sized from every edge in the designer; Visible gives it
            ' the selection frame and grab handles.
            Return Windows.Forms.Design.SelectionRules.Visible Or
                   Windows.Forms.Design.SelectionRules.Moveable Or
                   Windows.Forms.Design.SelectionRules.TopSizeable Or
                   Windows.Forms.Design.SelectionRules.BottomSizeable Or
                   Windows.Forms.Design.SelectionRules.LeftSizeable Or
                   Windows.Forms.Design.SelectionRules.RightSizeable
        End Get
    End Property

End Class
