Option Strict On
Option Explicit On

Imports Autodesk.Revit.DB

''' <summary>
''' Class thông tin của Filter Info.
''' </summary>
Public Class DravavanFilterInfo

    ''' <summary>
    ''' Tên của Filter.
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Lưu thông tin ID của Filter cho việc Xóa hoặc Sửa dễ dàng hơn.
    ''' </summary>
    Public Property Id As ElementId

End Class
