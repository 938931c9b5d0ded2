' Stand-in for the host's Excel and mail objects (not the real product): .xls files through NPOI,
' mail through System.Net.Mail.

Namespace XLS
    Public Class Book
        Private ReadOnly W As New HSSFWorkbook

        Public ReadOnly Property Sheets(index As Integer) As Sheet
            Get
                While W.NumberOfSheets <= index : W.CreateSheet() : End While
                Return New Sheet(W.GetSheetAt(index))
            End Get
        End Property

        Public Function NewStyle() As Style
            Return New Style(W)
        End Function

        Public Sub Save(path As String)
            Using f = File.Create(path) : W.Write(f) : End Using
        End Sub
    End Class

    Public Class Sheet
        Private ReadOnly S As ISheet

        Friend Sub New(s As ISheet)
            Me.S = s
        End Sub

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Cell
            Get
                Dim r = If(S.GetRow(row), S.CreateRow(row))
                Return New Cell(If(r.GetCell(col), r.CreateCell(col)))
            End Get
        End Property

        Public ReadOnly Property Cols(index As Integer) As Column
            Get
                Return New Column(S, index)
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly C As ICell

        Friend Sub New(c As ICell)
            Me.C = c
        End Sub

        Public WriteOnly Property Value As Object
            Set(value As Object)
                If TypeOf value Is Date Then
                    C.SetCellValue(CDate(value))
                ElseIf TypeOf value IsNot String AndAlso IsNumeric(value) Then
                    C.SetCellValue(CDbl(value))
                Else
                    C.SetCellValue(If(value, "").ToString())
                End If
            End Set
        End Property
    End Class

    Public Class Column
        Private ReadOnly S As ISheet, Index As Integer

        Friend Sub New(s As ISheet, index As Integer)
            Me.S = s : Me.Index = index
        End Sub

        Public WriteOnly Property Style As Style
            Set(value As Style)
                S.SetDefaultColumnStyle(Index, value.S)
                For i = 0 To S.LastRowNum
                    Dim c = S.GetRow(i)?.GetCell(Index)
                    If c IsNot Nothing Then c.CellStyle = value.S
                Next
            End Set
        End Property
    End Class

    Public Class Style
        Friend ReadOnly S As ICellStyle
        Private ReadOnly W As HSSFWorkbook

        Friend Sub New(w As HSSFWorkbook)
            Me.W = w : S = w.CreateCellStyle()
        End Sub

        Public WriteOnly Property Format As String
            Set(value As String)
                S.DataFormat = W.CreateDataFormat().GetFormat(value)
            End Set
        End Property
    End Class
End Namespace

' Writes a table's columns and the rows in view to an .xls file.
Public Class Exporter
    ''' <summary>
    ''' Format is never read in this stub, so Export always writes an .xls workbook, unlike the
    ''' host's exporter, which picks the output format from it.
    ''' </summary>
    Public Format, SourceTableName, FilePath As String

    Public Sub Export()
        Dim t = Tables(SourceTableName), rows = t.Rows, book As New XLS.Book, sheet = book.Sheets(0)
        For i = 0 To t.Cols.Count - 1
            sheet(0, i).Value = t.Cols(i).Caption
            For j = 0 To rows.Count - 1 : sheet(j + 1, i).Value = rows(j)(i) : Next
        Next
        book.Save(FilePath)
    End Sub
End Class

' The setting FOXTABLE_MAIL_PICKUP names a folder where each mail lands at once as a file instead of going to Host.
Public Class MailSender
    Public Host, Account, Password, From, [To], Title, Content As String

    Public Sub SendAsync()
        Dim c As New Net.Mail.SmtpClient(Host) With {.Credentials = New Net.NetworkCredential(Account, Password)}
        Dim pickup = Environment.GetEnvironmentVariable("FOXTABLE_MAIL_PICKUP")
        Dim m As New Net.Mail.MailMessage(From, [To], Title, Content)
        If pickup = "" Then
            c.SendAsync(m, Nothing)
        Else
            c.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
            c.PickupDirectoryLocation = pickup
            c.Send(m)
        End If
    End Sub
End Class
