Imports System.IO
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

''' <summary>
''' Экспорт строк отчётной формы в книгу Excel (.xlsx, пакет ClosedXML): строка формы —
''' строка листа, её колонки — ячейки. Книга пишется в рабочий каталог базы.
''' </summary>
Public Module МодульЭкспортаExcel

    ' Рамочные символы делят строку на колонки, как в ОтчФорма.ЯчейкиСтроки.
    Private Const РамочныеСимволы As String = "│┤╡╢╖╕╣║╗╝╜╛┐└┴┬├─┼╞╟╚╔╩╦╠═╬╧╨╤╥╙╘╒╓╫╪┘┌"

    ''' <summary>
    ''' Пишет строки в книгу «имяФайла.xlsx» рабочего каталога (прежняя книга с тем же именем
    ''' заменяется), сообщает путь и открывает книгу, если в системе есть чем.
    ''' </summary>
    Public Sub ЭкспортОтчётаВExcel(строки As List(Of String), заголовок As String, имяФайла As String)
        ' The name comes from the request or the window title and may hold characters a file name
        ' cannot.
        For Each знак In Path.GetInvalidFileNameChars()
            имяФайла = имяФайла.Replace(знак, "_"c)
        Next
        Dim путь As String = Path.Combine(ФайлНастроек.РабочийКаталог, имяФайла & ".xlsx")
        Try
            Using книга As New XLWorkbook()
                книга.Properties.Title = заголовок
                Dim лист = книга.Worksheets.Add("Отчёт")
                For ном = 0 To строки.Count - 1
                    Dim колонки = КолонкиСтроки(строки(ном))
                    For кол = 0 To колонки.Count - 1
                        ' Суммы, как их пишет Сервер (15000.00, -72000.00), — числом, чтобы Excel их складывал.
                        If Regex.IsMatch(колонки(кол), "^-?\d+\.\d+$") Then
                            лист.Cell(ном + 1, кол + 1).Value = Double.Parse(колонки(кол), Globalization.CultureInfo.InvariantCulture)
                        Else
                            лист.Cell(ном + 1, кол + 1).Value = колонки(кол)
                        End If
                    Next
                Next
                лист.Columns().AdjustToContents()
                книга.SaveAs(путь)
            End Using
            Уведомления.Показать(путь & " — строк: " & строки.Count.ToString, "Файл записан", Уведомления.ВидУведомления.Успех, 4000)
        Catch ex As Exception
            ' Typically the previous book with this name is still open in Excel.
            MessageBox.Show("Ошибка записи в файл:" & Environment.NewLine & ex.Message, "Экспорт в Excel", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Opening needs a program registered for .xlsx; without one (as under Mono) the book just
        ' stays written.
        Try
            Process.Start(путь)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Колонки строки отчёта. Строка с рамкой делится по рамочным символам; как при подстановке #N,
    ''' пропускаются только пустые куски (рамка у рамки или у края), а колонка из одних пробелов
    ''' остаётся пустой ячейкой, чтобы колонки таблицы не съезжали. Строка без рамки делится по
    ''' двум и более пробелам подряд, как в ОтчФорма.ЯчейкиСтроки: одиночный пробел слов не делит.
    ''' </summary>
    Private Function КолонкиСтроки(строка As String) As List(Of String)
        Dim результат As New List(Of String)
        Dim куски() As String
        If строка.IndexOfAny(РамочныеСимволы.ToCharArray()) >= 0 Then
            куски = строка.Split(РамочныеСимволы.ToCharArray())
        Else
            куски = Regex.Split(строка.Trim(), " {2,}")
        End If
        For Each кусок In куски
            If кусок <> "" Then результат.Add(кусок.Trim())
        Next
        Return результат
    End Function
End Module
