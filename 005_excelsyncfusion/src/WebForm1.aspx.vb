Imports Syncfusion.XlsIO
Imports System.Web
Imports System.Text

Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Código generado por el Diseñador de Web Forms "

    'El Diseñador de Web Forms requiere esta llamada.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Button5 As System.Web.UI.WebControls.Button
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents TextBox2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    'NOTA: el Diseñador de Web Forms requiere la siguiente declaración del marcador de posición.
    'No se debe eliminar o mover.
    Private designerPlaceholderDeclaration As System.Object

    'NOTA: el Diseñador de Web Forms requiere el siguiente método
    'No debe modificarse utilizándose el editor de código.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: el Diseñador de Web Forms requiere esta llamada de método
        'No la modifique con el editor de código.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Introducir aquí el código de usuario para inicializar la página
    End Sub



    ''' <summary>
    ''' Opens libro4.xls from the page's folder and dumps its sheets. An error while opening or
    ''' reading is caught, and the page returns with no message.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        'Leyendo el libro con el array 
        Dim engine As ExcelEngine = New ExcelEngine()
        Dim app As IApplication

        app = engine.Excel

        Try
            Dim libro As IWorkbook = engine.Excel.Workbooks.Open(Server.MapPath("libro4.xls"))
            ExcelVBA(libro)
        Catch excel As Exception
            Dim sender2 As String = "Error No se ha pododo abrir la hoja de cálculo"
        End Try


        ' This runs whether or not the Try succeeded, because the Catch swallows the error. It is
        ' set before Dispose so that open or changed workbooks, such as after the A1 write in
        ' ExcelVBA, do not raise a not-saved error.
        engine.ThrowNotSavedOnDestroy = False
        engine.Dispose()

    End Sub


    ''' <summary>
    ''' Writes the sheet count to TextBox2, then collects every non-blank cell of each sheet into
    ''' Salida, each entry ending in a carriage return, and shows it in Label1. Closes Libro at the
    ''' end, so callers must not use it afterwards.
    ''' </summary>
    Private Sub ExcelVBA(ByVal Libro As IWorkbook)
        Dim cont_filas As Integer
        Dim cont_columnas As Integer
        Dim Lineal As String
        Dim linea As Integer
        Dim linea_in As Integer
        Dim Ok As Boolean = True
        Dim Salida As New StringBuilder
        'Return the total number of worksheets
        Dim sheet_count As Integer = Libro.Worksheets.Count
        TextBox2.Text = sheet_count
        Dim sheet_seccion As Integer
        'Usando un objeto de las hojas de trabajo para cogerlo según interese
        For sheet_seccion = 0 To sheet_count - 1
            cont_filas = 0
            cont_columnas = 0
            ' Worksheets are indexed from 0 here, while Range rows and columns start at 1.
            Dim sheet As IWorksheet = Libro.Worksheets(sheet_seccion)
            ' Return the number of used cells in the worksheet.
            Dim numrows As Double = sheet.UsedRange.Count
            ' An empty A1 gets a non-breaking space. This changes only the in-memory workbook,
            ' which is never saved here.
            If sheet.Range(1, 1).Value = "" Then
                sheet.Range(1, 1).Value = ChrW(160)
            Else

            End If
            ' Reset for each sheet so that a failure on one sheet does not skip the sheets after
            ' it.
            Ok = True
            Try
                ' The empty loop leaves cont_filas at Rows.Length + 1, so 5 used rows give 6. If
                ' reading the range throws, the whole sheet is skipped.
                For cont_filas = 1 To sheet.UsedRange.Rows.Length
                Next
            Catch ex As Exception
                cont_filas = 0
                Ok = False
            End Try

            Try
                ' Same for columns: 3 used columns leave cont_columnas at 4.
                For cont_columnas = 1 To sheet.UsedRange.Columns.Length
                Next
            Catch ex As Exception
                cont_columnas = 0
                Ok = False
            End Try


            If Ok = True Then
                ' Scans from A1 with a margin. For 5 rows and 3 columns it reads rows 1 to 16 and
                ' columns 1 to 14, wherever the used range starts.
                For linea = 1 To cont_filas + 10
                    For linea_in = 1 To cont_columnas + 10
                        ' Formula text wins, so a formula cell adds its formula, not its result.
                        If Not Trim(sheet.Range(linea, linea_in).Formula) = "" Then
                            Lineal = sheet.Range(linea, linea_in).Formula
                            Salida.Append(Lineal + Chr(13))
                        Else
                            If Not Trim(sheet.Range(linea, linea_in).Value) = "" Then
                                Salida.Append(sheet.Range(linea, linea_in).Value.ToString() + Chr(13))
                            Else
                            End If

                        End If
                    Next
                Next
            End If

        Next
        '------------------------------------
        Label1.Text = Salida.ToString()
        Libro.Close()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Creando un libro con formulas
        Dim engine As ExcelEngine = New ExcelEngine()
        Dim app As IApplication

        app = engine.Excel
        ' Only opens the template, takes its first sheet and closes it; nothing is read, changed
        ' or saved.
        Try
            Dim libro As IWorkbook = engine.Excel.Workbooks.Open(Server.MapPath("FormulaTemplate.xls"))
            Dim Hoja As IWorksheet
            Hoja = libro.Worksheets(0)

            ' Closing the workbook
            libro.Close()
        Finally
            engine.ThrowNotSavedOnDestroy = False
            engine.Dispose()
        End Try
    End Sub


End Class
