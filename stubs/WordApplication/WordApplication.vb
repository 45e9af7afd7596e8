' Stand-in for Microsoft Word's automation object and its Office Assistant, for
' FrontierOfficeInterop. There is no COM here: CreateObject("Word.Application") finds this class by
' its ProgId. A balloon's Show writes its heading and text to the console.
Imports System.Runtime.InteropServices

<ProgId("Word.Application")>
Public Class Application
    Public Property Visible As Boolean
    Public ReadOnly Property Assistant As New Assistant()

    Public Sub Activate()
        Visible = True
    End Sub

    Public Sub Quit()
        Visible = False
        Assistant.Visible = False
    End Sub
End Class

Public Class Assistant
    Public Property Visible As Boolean
    Public Property Animation As Integer

    Public Function NewBalloon() As Balloon
        Return New Balloon()
    End Function
End Class

Public Class Balloon
    Public Property Heading As String = ""
    Public Property Text As String = ""
    Public Property Button As Integer

    Public Sub Show()
        Console.WriteLine("Office Assistant balloon: " & Heading & ": " & Text)
    End Sub
End Class
