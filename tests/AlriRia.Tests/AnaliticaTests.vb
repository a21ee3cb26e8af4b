Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Xunit

' Cost centres (table COSTO), analytic lines posted with the entries (ANALI) and the
' electricity module (MELEC, with the bundled centres CECOS00 and concepts COCOS00).
<Collection("Servicio")>
Public Class AnaliticaTests
    Private ReadOnly U As New Usuario()

    Private Function Pedir(Comando As String, Texto As String, Optional Empresa As String = "Taller") As String
        Return U.Pedir(Comando, Texto & "<EMPRESA>" & Empresa & "</EMPRESA>")
    End Function

    Private Function Menu(Funct As String, ParamArray Valores() As String) As String
        Return Items(Funct, "", String.Concat(Valores.Select(Function(V, I) "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V & "</VALOR>")))
    End Function

    Private Function Items(Funct As String, Otros As String, Contenido As String, Optional Empresa As String = "Taller") As String
        Return U.Pedir("NSMENU", "<EMPRESA>" & Empresa & "</EMPRESA>" & Otros & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & Contenido & "</ITEM>")
    End Function

    Private Sub Asiento(Empresa As String, Fecha As String, Lineas As String)
        Assert.StartsWith("OK", U.Pedir("GRABARASIENTO", "<EMPRESA>" & Empresa & "</EMPRESA><ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" & Lineas & "</ASIENTO>"))
    End Sub

    Private Shared Function Apunte(Cuenta As String, Tipo As String, Importe As String) As String
        Return "<APUNTE CUENTA=""" & Cuenta & """ DESCRIPCION=""Gasto " & Cuenta & """ TIPO=""" & Tipo & """ IMPORTE=""" & Importe & """/>"
    End Function

    Private Shared Function Filas(Texto As String) As String()()
        Return Texto.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(F) F.Split(CChar(vbTab)).Select(Function(C) C.Trim()).ToArray()).ToArray()
    End Function

    ' The text of each row of an HTML listing, one array of cell texts a row.
    Private Shared Function Celdas(Html As String) As List(Of String())
        Return Regex.Matches(Html, "<TR>(.*?)</TR>").Cast(Of Match)().Select(Function(R) Regex.Matches(R.Groups(1).Value, "<T[DH][^>]*>(.*?)</T[DH]>").Cast(Of Match)().Select(Function(C) Regex.Replace(C.Groups(1).Value, "<[^>]*>", "").Trim()).ToArray()).ToList()
    End Function

    ' The cells of each row of a listing in XML (Row C0=... C1=...).
    Private Shared Function Listado(Xml As String) As String()()
        Return XElement.Parse(Xml.Substring(Xml.IndexOf("<Listado>"))).Descendants("Row").Select(Function(R) R.Attributes().Select(Function(A) A.Value).ToArray()).ToArray()
    End Function

    ' A company with two cost centres, expense accounts 6280/6290 under analytic control and one
    ' entry that spreads both expenses over the centres (the second account line is GRD 1).
    Private Sub EmpresaConAnalitica()
        U.CrearEmpresa("Taller")
        Assert.Equal("1000000001", Pedir("CREARCTAANALI", "<CUENTA>1000000001</CUENTA><TITULO>Taller</TITULO>"))
        Assert.Equal("1000000002", Pedir("CREARCTAANALI", "<CUENTA>100*</CUENTA><TITULO>Oficina</TITULO>"))
        For Each Cuenta In {"6280000001", "6290000001"}
            Assert.Equal(Cuenta, Pedir("CREARCTA", "<CUENTA>" & Cuenta & "</CUENTA><TITULO>Gastos</TITULO>"))
        Next
        Assert.Equal("OK", Pedir("ANALITICACUENTAS", "h" & vbTab & "t" & vbTab & "n" & vbTab & "628" & vbTab & "1" & vbLf &
                                                      "h" & vbTab & "t" & vbTab & "n" & vbTab & "6290000001" & vbTab & "1"))
        Asiento("Taller", "10/02/2025", Apunte("6290000001", "D", "100") & Apunte("6280000001", "D", "50") & Apunte("5720000001", "H", "150") &
                "<ANALI CUENTA=""6290000001"" CODANALI=""1000000001"" IMPORTE=""60"" DESCRIPCION=""Taller""/>" &
                "<ANALI CUENTA=""6290000001"" CODANALI=""1000000002"" IMPORTE=""40"" DESCRIPCION=""Oficina""/>" &
                "<ANALI CUENTA=""6280000001"" GRD=""1"" CODANALI=""1000000001"" IMPORTE=""50""/>")
    End Sub

    <Fact> Public Sub PlanDeCentrosDeCoste()
        U.CrearEmpresa("Taller")
        Assert.Equal("10", Pedir("GETMAXANALI", ""))
        Assert.Equal("1000000001", Pedir("CREARCTAANALI", "<CUENTA>1000000001</CUENTA><TITULO>Taller</TITULO>"))
        Assert.Equal("1000000002", Pedir("CREARCTAANALI", "<CUENTA>100*</CUENTA><TITULO>Oficina</TITULO>"))
        Assert.Equal({"1000000001", "1000000002"}, Filas(Pedir("LEERCENTROCOSTO", "<CUENTA>SI</CUENTA><TITULO>NO</TITULO>")).Select(Function(F) F(0)))
        Assert.Equal("Taller", Pedir("GETTITULOANALI", "1000000001"))
        Assert.Equal("Cuenta inexistente", Pedir("GETTITULOANALI", "1000000009"))
        Assert.Equal("1000000002 Oficina;", Regex.Replace(Pedir("GETCOINCIDENTESANALI", "Ofi"), " +;", ";"))
        Assert.Equal("2" & vbTab & "1000000001,Taller" & vbTab & "1000000002,Oficina", Pedir("BUSCARCOSTO", "100"))
        Assert.Equal("1" & vbTab & "1000000002,Oficina", Pedir("BUSCARCOSTO", "Ofi"))
        ' COSTOVERIFICA proposes the next free number under a prefix and checks a typed one.
        Assert.Equal("1000000003", Pedir("COSTOVERIFICA", "100000000*"))
        Assert.Equal("1000000003", Pedir("COSTOVERIFICA", "1.3"))
        Assert.Equal("ERROR Cuenta ya existe", Pedir("COSTOVERIFICA", "1000000001"))
        Assert.Equal("ERROR Lóngitud de cuenta = 10 dígitos", Pedir("COSTOVERIFICA", "123"))
        Assert.Equal("OK", Pedir("MODIFICARCENTRO", "c" & vbLf & "h" & vbTab & "t" & vbTab & "n" & vbTab & "1000000002" & vbTab & "Oficina central"))
        Assert.Equal("Oficina central", Pedir("GETTITULOANALI", "1000000002"))
        ' Menu 1125 files centres and titles: the detail length gives level 0, a prefix its level.
        Assert.StartsWith("CTA:", Items("1125", "", "<DESCRIPCION>2</DESCRIPCION><VALOR>Servicios</VALOR><DESCRIPCION>2000000001</DESCRIPCION><VALOR>Almacen</VALOR>"))
        Dim Detalle = {"1000000001", "1000000002", "2000000001"}
        Assert.Equal(Detalle, Filas(Pedir("LEERCENTROSCOSTO3", "0,9,0")).Select(Function(F) F(0)))
        Assert.Equal(Detalle, Filas(Menu("1113", "0", "9", "0")).Select(Function(F) F(0)))
        Assert.Equal(Detalle, Filas(U.Pedir("CNENLACE", "LEERCENTROSCOSTO<EMPRESA>Taller</EMPRESA>")).Select(Function(F) F(0)))
        Assert.Equal({"2"}, Filas(Menu("COSTSHOW", "0", "9", "1")).Select(Function(F) F(0)))
        Assert.Equal(4, Filas(Menu("COSTSHOW", "0", "9", "6")).Length)
    End Sub

    <Fact> Public Sub AsientoRepartidoEnCentros()
        EmpresaConAnalitica()
        Assert.Equal({"1", "1", " "}, {Pedir("ISANALITICA", "6280000001"), Pedir("ISANALITICA", "6290000001"), Pedir("ISANALITICA", "5720000001")})
        Assert.Equal({"6280000001", "6290000001"}, Filas(Menu("377", "6", "7", "0")).Where(Function(F) F(0) = "1").Select(Function(F) F(1)))
        ' Each account line keeps only its own analytic lines (link 000001 for 6290, 000002 for 6280).
        Dim Enlace1 = Celdas(Pedir("LEERANALITICAPORENLACE", "000001"))
        Assert.Equal({"1000000001", "1000000002", "Total..."}, Enlace1.Skip(1).Select(Function(F) If(F(0) = "", F(1), F(0))))
        Assert.Equal("100,00", Enlace1.Last()(2))
        Assert.Equal({"1000000001", "50,00"}, Celdas(Pedir("LEERANALITICAPORENLACE", "000002")).Skip(1).Select(Function(F) {F(0), F(2)}).Single())
        ' The centre's months: February 60 + 50; posting created its parents, with the sum of both.
        Dim Centro = Pedir("LEERCENTROCOSTO2", "1000000001").Split("|"c)
        Assert.Equal("Taller", Centro(0))
        Assert.Equal({"Febrero", "110", "0", "110", "110"}, Filas(Centro(1))(1))
        Assert.Equal({"Febrero", "150,00"}, Filas(Pedir("LEERPLAN4", "100||COSTO"))(2).Take(2))
        Assert.Equal("NO EXISTE", Pedir("LEERCENTROCOSTO2", "1000000009").Split("|"c)(0))
        ' A credit line counts against the centre.
        Asiento("Taller", "05/03/2025", Apunte("5720000001", "D", "20") & Apunte("6290000001", "H", "20") &
                "<ANALI CUENTA=""6290000001"" CODANALI=""1000000001"" IMPORTE=""20""/>")
        Assert.Equal({"Marzo", "0", "-20", "-20", "90"}, Filas(Pedir("LEERCENTROCOSTO2", "1000000001").Split("|"c)(1))(2))
        ' Menu 506: the ledger of each centre with its running balance.
        Dim Mayor = Celdas(Menu("506", "1000000000", "1999999999", "01/01/2025", "31/12/2025"))
        Assert.Equal({"110,00", "90,00", "40,00"}, Mayor.Where(Function(F) F.Length > 7 AndAlso F(2).Contains("/")).Select(Function(F) F(7)).Skip(1))
        Assert.StartsWith("ERROR Verifique bien las fechas", Menu("506", "1", "2", "31/12/2025", "01/01/2025"))
        ' Menu 507: by account, each centre's debit and credit, and the totals.
        Dim PorCuenta = Listado(Items("507", "<HIDDEN>0</HIDDEN>", String.Concat({"1", "0", "6000000000", "6999999999", "1000000000", "1999999999", "01/01/2025", "31/12/2025"}.Select(Function(V, I) "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V & "</VALOR>"))))
        Assert.Equal({"Total General", "150,00", "-20,00"}, PorCuenta.Single(Function(F) F(5) = "Total General").Skip(5).Take(3))
        ' Menu 508 lists the controlled accounts, 509 finds no fault in these entries.
        Assert.Equal({"6280000001", "6290000001"}, Celdas(Menu("508", "1")).Skip(1).Select(Function(F) F(0)))
        Assert.Equal("MSG:No se encontraron errores en el Centro de Costos", Menu("509", "0", "0", "0"))
    End Sub
    <Fact> Public Sub MenusDeCentrosDeCoste()
        EmpresaConAnalitica()
        ' 1126 checks the centres against the levels (1234510): 1000000001 has no parent of 4 digits.
        Assert.Contains(Celdas(Menu("1126", "")), Function(F) F.Length > 2 AndAlso F(0) = "1000" AndAlso F(2) = "4")
        ' 501 sets the levels: only when ticked, only with valid levels, never against posted lines.
        Assert.Equal("Debe marcar la casilla acometer", Menu("501", "", "1", "2", "3", "0", "0", "10", "", "", "0"))
        Assert.Equal("ERROR El Segúndo nivel no puede ser menor que el primer nivel", Menu("501", "", "3", "2", "0", "0", "0", "10", "", "", "1"))
        Assert.Contains("No se puede cambiar el Centro de Costos!", Menu("501", "", "1", "2", "0", "0", "0", "8", "", "", "1"))
        Assert.Equal("OK", Menu("501", "", "1", "2", "3", "0", "0", "10", "", "", "1"))
        Assert.Equal("1230010", Pedir("GETTOTAL", "NivelesCosto"))
        ' A parent missing for a level is filed on that level: with 2, 4 and 6 digits, 100000 on the third.
        Assert.Equal("OK", Menu("501", "", "2", "4", "6", "0", "0", "10", "", "", "1"))
        Assert.Equal("100000", Filas(Menu("1113", "1", "2", "3")).Single()(0))
        Assert.Equal("OK", Menu("501", "", "1", "2", "3", "0", "0", "10", "", "", "1"))
        ' 502 takes the detail length from the last two digits and files the parents of each level.
        Dim Nueva = Function(Cuenta As String) Items("502", "", "<DESCRIPCION>Cuenta Auxiliar</DESCRIPCION><VALOR>" & Cuenta & "</VALOR><DESCRIPCION>Titulo</DESCRIPCION><VALOR>Ventas</VALOR>")
        Assert.Equal("NUEVO", Nueva("3000000001"))
        Assert.Equal("ERROR La cuenta 3000000001 ya existe como Ventas", Nueva("3000000001"))
        Assert.Equal("ERROR La Cuenta Auxiliar debe tener exactamente 10 Dígitos", Nueva("30001"))
        Assert.Equal({"3", "30", "300"}, {"1", "2", "3"}.Select(Function(N) Filas(Menu("1113", "3", "4", N)).Single()(0)))
        Assert.Equal("EDITAR", Items("504", "<TITULO>3000000001 Ventas</TITULO>", "<DESCRIPCION>Nuevo Titulo</DESCRIPCION><VALOR>Tienda</VALOR>"))
        Assert.Equal("Tienda", Pedir("GETTITULOANALI", "3000000001"))
        ' 503 deletes only a centre with no lines.
        Assert.Equal("ERROR Debe marcar la casilla 'Seguro de dar de baja?'", Menu("503", "", "3000000001", "0"))
        Assert.Contains("NO puede ser eliminada", Menu("503", "", "1000000001", "1"))
        Assert.Equal("OK Cuenta eliminada", Menu("503", "", "3000000001", "1"))
        Assert.Equal("Cuenta inexistente", Pedir("GETTITULOANALI", "3000000001"))
        ' 505 rebuilds every centre from its lines, the parents included.
        Assert.Equal("ERROR Debe marcar confirmar", Menu("505", "0"))
        Assert.Equal("OK El Recálculo se completó con éxito", Menu("505", "1"))
        Assert.Equal({"Febrero", "150", "0", "150", "150"}, Filas(Pedir("LEERCENTROCOSTO2", "1").Split("|"c)(1))(1))
        Assert.Equal({"Febrero", "40", "0", "40", "40"}, Filas(Pedir("LEERCENTROCOSTO2", "1000000002").Split("|"c)(1))(1))
        ' Menu 111 with a centre recalculates the chart from that centre's lines alone.
        Assert.Equal("MSG El Recálculo se completó con éxito", Menu("111", "", "1000000001"))
        Assert.Equal("110", Pedir("GETTOTAL", "CARGOSA"))
        ' 510 switches the control off for an account and those beneath it.
        Dim Control = Celdas(Items("510", "<TITULO>628 Suministros</TITULO>", "<DESCRIPCION>Controla Analìtica</DESCRIPCION><VALOR>0</VALOR>"))
        Assert.Equal({"6280000001", "No"}, Control.Last().Where(Function(C, I) I <> 1))
        Assert.Equal("0", Pedir("ISANALITICA", "6280000001"))
        ' 509 reports an analytic account line whose centres do not add up to it.
        Pedir("ANALITICACUENTAS", "h" & vbTab & "t" & vbTab & "n" & vbTab & "6290000001" & vbTab & "1")
        Asiento("Taller", "20/03/2025", Apunte("6290000001", "D", "80") & Apunte("5720000001", "H", "80") &
                "<ANALI CUENTA=""6290000001"" CODANALI=""1000000002"" IMPORTE=""30""/>")
        Assert.Equal({"No coincide el importe", "20/03/25", "000002", "6290000001", "80,00"}, Celdas(Menu("509", "0", "0", "0")).Last())
    End Sub
    <Fact> Public Sub ModuloElectricas()
        U.CrearEmpresa("Luz")
        Pedir("PUTTOTAL", "ModuloElectricas<VALOR>1</VALOR>", "Luz")
        Dim Electricas = Function(Orden As String) U.Pedir("MODULOELECTRICAS", Orden & "<EMPRESA>Luz</EMPRESA>")
        ' The bundled centres (CECOS00) and concepts (COCOS00), each centre with its concepts.
        Assert.Equal("100" & vbTab & "Distribución~200" & vbTab & "Estructura~", U.Pedir("LEERCECOS", "<EMPRESA>Luz</EMPRESA>"))
        Assert.Equal("200" & vbTab & "Estructura" & vbTab & "200~Estructura~Servicios generales~2@/30~Suministros~Suministros~1@/", Filas(Electricas("LEERCECOS|1"))(1).Aggregate(Function(A, B) A & vbTab & B))
        Assert.Equal("10" & vbTab & "Personal20" & vbTab & "Mantenimiento", Electricas("LEERCOCOS|100"))
        Assert.Equal({"30", "Suministros", "Suministros", "628", "200"}, Filas(Electricas("CONSULTACECOS|")).Last())
        ' Lines go to the line of their own account (GRD = its position in the entry).
        Asiento("Luz", "15/01/2025", Apunte("6400000001", "D", "1000") & Apunte("6220000001", "D", "200") & Apunte("5720000001", "H", "1200") &
                "<ANALI CUENTA=""6400000001"" GRD=""0"" CECO=""100"" COCO=""10"" CINI=""I28151B2"" IMPORTE=""600"" DESCRIPCION=""Nominas red""/>" &
                "<ANALI CUENTA=""6400000001"" GRD=""0"" CECO=""200"" COCO=""30"" IMPORTE=""400"" DESCRIPCION=""Nominas oficina""/>" &
                "<ANALI CUENTA=""6220000001"" GRD=""1"" CECO=""100"" COCO=""20"" IMPORTE=""200"" DESCRIPCION=""Reparacion""/>")
        Asiento("Luz", "20/02/2025", Apunte("6280000001", "D", "300") & Apunte("5720000001", "H", "300") &
                "<ANALI CUENTA=""6280000001"" GRD=""0"" CECO=""200"" COCO=""30"" IMPORTE=""300"" DESCRIPCION=""Luz oficina""/>")
        Assert.Equal({"100 10 I28151B2 600,00", "200 30  400,00"},
                     Celdas(Pedir("LEERANALITICAPORENLACE", "000001", "Luz")).Skip(1).Take(2).Select(Function(F) String.Join(" ", F(0), F(1), F(2), F(4))))
        Assert.Equal({"Enero", "400", "0", "400", "400"}, Filas(Electricas("LEERCENTROSCOSTO|200=30").Split("|"c)(1))(1).Take(5))
        Assert.Equal({"Febrero", "300", "0", "300", "700"}, Filas(Electricas("LEERCENTROSCOSTO|200=30").Split("|"c)(1))(2).Take(5))
        Assert.Equal({"Enero", "800", "0", "800", "800"}, Filas(Electricas("LEERCENTROSCOSTO|100=").Split("|"c)(1))(1).Take(5))
        Assert.StartsWith("ERROR: ", Electricas("LEERCENTROSCOSTO|100"))
        ' The ledger by centre and concept, with a running balance.
        Dim Extracto = Filas(Electricas("DOEXTRACTO|100,200,10,30,01/01/2025,31/12/2025,0,1,0"))
        Assert.Equal({"600", "800", "1200", "1500"}, Extracto.Where(Function(F) F.Length > 7).Select(Function(F) F(7)))
        Assert.Equal({"*200", "Estructura"}, Extracto.First(Function(F) F(0) = "*200").Where(Function(C) C <> ""))
        Assert.Equal(2, Filas(Electricas("DOEXTRACTO|100,100,10,30,01/01/2025,31/01/2025,0,0,0")).Count(Function(F) F.Length > 7))
        Assert.Equal({"400", "700"}, Filas(Electricas("INFORMEXCOCO|0,0,30,30,01/01/2025,31/12/2025")).Where(Function(F) F.Length > 7).Select(Function(F) F(7)))
        Assert.Equal("ERROR: Parametros insuficientes para InformeXCoco.", Electricas("INFORMEXCOCO|0,0,30"))
        Assert.Equal({"200", "30", "400", "1000"}, Filas(Electricas("INFORMEXCUENTA|100,200,10,30,6400000001,6400000001,x,y")).Last().Skip(2))
        Assert.Equal({"*I28151B2", "100-Distribución", "10-Personal"}, Filas(Electricas("INFORMEXCINI|100,200,10,30,,01/01/2025,31/12/2025")).SelectMany(Function(F) F).Where(Function(C) C.Contains("-") OrElse C.StartsWith("*")).Take(3))
        Assert.Equal({"6220000001", "622", "Reparacion", "100", "20"}, Filas(Electricas("DOINFORMEC1"))(1).Take(5))
        Assert.Equal({"OPVC-001", "1", "6280000001", "628", "200", "30"}, Filas(Electricas("DOINFORMEC5")).Last().Take(6))
        Asiento("Luz", "28/02/2025", Apunte("6400000001", "D", "150") & Apunte("4753000001", "H", "150"))
        Pedir("PUTTOTAL", "CCAA<VALOR>13</VALOR>", "Luz")
        Assert.Equal({"0000", "00", "13", "", "150"}, Filas(Electricas("DOINFORMEC2")).Single())
        ' With the account's postcode in the shipped CPNSN00, its code is split into country and region.
        Pedir("UPDATE", "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4753000001" & vbTab & "5=41001</CAMPOS>", "Luz")
        Assert.Equal({"091", "41", "13", "", "150"}, Filas(Electricas("DOINFORMEC2")).Single())
        ' The check finds the concept that does not admit the account and the centre that needs a CINI.
        Dim Errores = Filas(Electricas("COMPROBARDATOSCECOCOCOS"))
        Assert.Equal({"*_Cuenta contable no compatible", "*_Movimientos sin Cini Obligatorio"}, Errores.Where(Function(F) F(0).StartsWith("*_")).Select(Function(F) F(0)))
        Assert.Equal({"6400000001", "000001", "400", "200", "30"}, Errores(1).Take(5))
        Assert.Equal({"6220000001", "000001", "200", "100", "20", "Cini obligatorio."}, Errores.Last())
    End Sub
End Class
