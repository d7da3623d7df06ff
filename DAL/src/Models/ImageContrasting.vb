' Maps two image tables through the ObjectCrud base: per-image brightness and contrast values, and
' a rectangular image area stored as start and end coordinates. The area can return its four
' corners as Points.
Imports System.Drawing

Namespace Models
<TableName("ImageContrastBrightness")>
Public Class ImageContrastBrightness
    Inherits ObjectCrud(Of ImageContrastBrightness)

    Private Const TableName As String = "ImageContrastBrightness"
    Public Property Brightness As Integer
    Public Property Contrast As Integer
    Public Property ImageID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class

<TableName("ImageContrasting")>
Public Class ImageContrasting
    Inherits ObjectCrud(Of ImageContrasting)

    Private Const TableName As String = "ImageContrasting"
    Public Property EndX As Integer
    Public Property EndY As Integer
    Public Property ImageContrastID As Guid
    Public Property ImageID As Guid
    Public Property ImageTypeID As Guid
    Public Property StartX As Integer
    Public Property StartY As Integer

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

    ''' <summary>
    ''' The corners pair the coordinates as P1 (StartX, StartY), P2 (StartX, EndY), P3 (EndX,
    ''' StartY) and P4 (EndX, EndY). For start (10, 20) and end (50, 80), that gives P2 = (10, 80)
    ''' and P3 = (50, 20).
    ''' </summary>
    Public Function GetP1() As Point
        Dim p As New Point(StartX, StartY)
        Return p
    End Function
    ''' <summary>
    ''' P1 and P2 share the start-X edge, and P3 and P4 share the end-X edge, so taking the points
    ''' in order does not go round the rectangle.
    ''' </summary>
    Public Function GetP2() As Point
        Dim p As New Point(StartX, EndY)
        Return p
    End Function
    Public Function GetP3() As Point
        Dim p As New Point(EndX, StartY)
        Return p
    End Function
    Public Function GetP4() As Point
        Dim p As New Point(EndX, EndY)
        Return p
    End Function

End Class

End Namespace
