''' <summary>
''' Declares no members. The Designer half supplies the UserControl base.
''' </summary>
Friend Class FrontierBobScrollbarControl

End Class
