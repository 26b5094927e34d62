Option Strict On
Option Explicit On

Imports Autodesk.Revit.DB

''' <summary>
''' Class thông tin của View Template.
''' </summary>
Public Class DravavanViewTemplateInfo

    ''' <summary>
    ''' Tên của View Template.
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Lưu thông tin ID của view template cho việc Xóa hoặc Sửa dễ dàng hơn.
    ''' </summary>
    Public Property Id As ElementId

End Class
