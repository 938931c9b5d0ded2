' Before a file is attached, picks its save subfolder from the 顾问单位 row whose _Identify equals the
' row's 单位ID.
Option Compare Text

Imports System
Imports Foxtable

Public Module UserCode
    Public Sub BeforeAttachFile(ByVal e As Foxtable.BeforeAttachFileEvents)
        ' 此过程将在附加文件处理之前发生
		Dim DataRow As DataRow = e.DataRow
		
		Dim DeptIdentify As Integer = DataRow("单位ID")
		Dim AdvDept As DataRow = DataTables("顾问单位").Find("_Identify=" & DeptIdentify, "", 0)
		
		' If no row matches, SubFolder is left as it was.
		If AdvDept IsNot Nothing Then
		    '设置保存的子路径
			e.SubFolder = AdvDept("单位名称")
		End If
    End Sub

End Module
