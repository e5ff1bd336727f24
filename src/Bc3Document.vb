''' <summary>
''' Reads a text file of "|"-separated records, each led by a "~" tag, into a coefficients object
''' and a list of concepts, and renders the concepts as a levelled tree. ParseFile reads line by
''' line, joins ~T records that span several lines, and passes each record to ParseRecord.
''' ParseRecord sends ~K, ~C, ~D, ~T and ~M records to the nested classes and accepts any other tag
''' unread. ~C records create concepts, while ~D, ~T and ~M records find an existing one by code
''' through FindConcepto. So the ~C record must come first, or ~D and ~T data is dropped and a ~M
''' record raises an exception that makes ParseFile return False.
''' </summary>
Friend Class Bc3Document
    Public Sub New()

    End Sub

    Private gCoeficientes As New BDC3Coeficientes
    Friend Property Coeficientes As BDC3Coeficientes
        Get
            Return gCoeficientes
        End Get
        Set(value As BDC3Coeficientes)
            gCoeficientes = value
        End Set
    End Property

    ''' <summary>
    ''' Concepts in the order their ~C records were read. Every lookup scans from the start, so when
    ''' two concepts share a first code the earlier one always wins.
    ''' </summary>
    Private gConceptos As New List(Of BDC3Concepto)
    Friend Property Conceptos As List(Of BDC3Concepto)
        Get
            Return gConceptos
        End Get
        Set(value As List(Of BDC3Concepto))
            gConceptos = value
        End Set
    End Property


    ''' <summary>
    ''' Only the first code of each concept is compared, and the trailing '#' marks are removed from
    ''' the searched code. Root and chapter codes are stored without them, so "A##", "A#" and "A"
    ''' all find the same concept, and "X#Y" finds "X#Y". Returns Nothing when no concept matches.
    ''' </summary>
    Friend Function FindConcepto(pStrCodigo As String, Optional pStrPadre As String = "") As BDC3Concepto

        ' With a parent code given, only that code is searched for and pStrCodigo plays no part;
        ' otherwise pStrCodigo is searched. Either way the scan is linear over Conceptos.
        If Len(pStrPadre) <> 0 Then

            Dim lngP, lngT As Long

            Dim bolFlag As Boolean
            Dim mConcepto As BDC3Concepto = Nothing

            lngT = Me.Conceptos.Count - 1

            For lngP = 0 To lngT
                If Me.Conceptos(lngP).StrCodigo(0) = pStrPadre.TrimEnd("#"c) Then
                    mConcepto = Me.Conceptos(lngP)
                    bolFlag = True
                    Exit For
                End If
            Next lngP

            If bolFlag Then
                Return mConcepto
            End If

        Else

            Dim lngP, lngT As Long

            lngT = Me.Conceptos.Count - 1

            For lngP = 0 To lngT
                If Me.Conceptos(lngP).StrCodigo(0) = pStrCodigo.TrimEnd("#"c) Then
                    FindConcepto = gConceptos(lngP)
                    Exit Function
                End If
            Next lngP

        End If

        FindConcepto = Nothing
        Exit Function

    End Function

    ''' <summary>
    ''' Returns the first concept whose class is "Raiz". Only FillCodigos sets that class, for a
    ''' first code ending in "##"; the BytTipo setter never produces it. Returns Nothing when no
    ''' such concept exists, including on an empty list.
    ''' </summary>
    Friend Function Raiz() As BDC3Concepto

        Dim lngP, lngT As Long

        lngT = Me.Conceptos.Count - 1

        For lngP = 0 To lngT
            If Me.Conceptos(lngP).StrClase = "Raiz" Then
                Raiz = gConceptos(lngP)
                Exit Function
            End If
        Next lngP

        Raiz = Nothing
        Exit Function

    End Function

    ''' <summary>
    ''' Gives one line per printed concept. Each concept in the list is asked with pBolAlsoUnitary
    ''' False, so only concepts with children start output, and each then prints its whole subtree.
    ''' A concept with children that is also a child of another therefore appears under its parent
    ''' and again when the loop reaches it, with whatever level it holds at that moment.
    ''' </summary>
    Friend Function AsString() As String

        Dim I As Long
        Dim strTextResult As String = ""

        For I = 0 To Me.Conceptos.Count - 1
            strTextResult = strTextResult & Me.Conceptos.Item(I).AsString(False, Me)
        Next I

        Return strTextResult

    End Function

    ''' <summary>
    ''' Visits each concept with pBolAlsoUnitary False and returns True once all are visited; the
    ''' per-concept results are not combined into the return value.
    ''' </summary>
    Friend Function Store() As Boolean

        Dim I As Long

        For I = 0 To Me.Conceptos.Count - 1
            Me.Conceptos.Item(I).Store(False, Me)
        Next I

        Return True

    End Function

    ''' <summary>
    ''' Returns True when every line was read and parsed. Returns False when a parser returned False
    ''' or any exception was raised, including one from opening a missing file.
    ''' </summary>
    Friend Function ParseFile(pStrFileName As String) As Boolean


        Try

            Dim strSr As String

            ' The file number 1 is fixed, so it must not be open elsewhere while this runs; every
            ' exit path below closes it.
            FileOpen(1, pStrFileName, OpenMode.Input)

            While EOF(1) = False
                strSr = LineInput(1)
                ' A ~T text may hold line breaks: its record goes on over the next lines until the
                ' "|" that closes the text.
                Do While Left(strSr, 3) = "~T|" And UBound(Split(strSr, "|")) < 3 And Not EOF(1)
                    ' Example: "~T|A|first" splits into three fields (UBound 2), so the next line
                    ' "second|" is appended after a CRLF; the joined record has four fields and
                    ' the loop ends. The stored text keeps the CRLF. At end of file a partial
                    ' record is parsed as it is.
                    strSr = strSr & vbCrLf & LineInput(1)
                Loop
                ' Reading stops at the first record whose parser returns False; records already
                ' parsed stay in the document.
                If Me.ParseRecord(strSr) = False Then
                    FileClose(1)
                    Return False
                End If
            End While

            FileClose(1)

            Return True

        Catch ex As Exception
            ' Exceptions from parsers land here too, for example a ~M record whose concept is not
            ' in Conceptos yet, or a ~K field without a "\" separator. Concepts read before the
            ' failure remain loaded.
            FileClose(1)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Splits a record on "|" and picks its handler from the tag in field 0. Each handler gets the
    ''' whole field array, tag included, so field 1 is the first value after the tag.
    ''' </summary>
    Private Function ParseRecord(pStrRecord As String) As Boolean

        Dim strArrData() As String
        ' These locals only carry the Parse methods. Concepto.Parse builds and adds its own new
        ' concept, and ParseTexto, Descomposicion.Parse and Medicion.Parse look up an existing
        ' one, so these instances themselves are discarded.
        Dim mConcepto As New BDC3Concepto
        Dim mDescomposicion As New BDC3Descomposicion
        Dim mMedicion As New BDC3Medicion

        ' Lines without any "|", such as blank lines, are skipped and count as successful.
        If InStr(1, pStrRecord, "|") > 0 Then

            strArrData = Split(pStrRecord, "|")

            Select Case strArrData(0)
                Case "~V"
                    Return True
                Case "~K" '--> CARACTERES
                    Return Me.gCoeficientes.Parse(strArrData, Me)
                Case "~C" '--> CONCEPTOS(A MEDICION)
                    Return mConcepto.Parse(strArrData, Me)
                Case "~D" '--> DESCOMPOSICION
                    Return mDescomposicion.Parse(strArrData, Me)
                Case "~Y"
                    Return True
                Case "~R" '--> RETENTIONS
                    Return True
                Case "~T" '--> TEXTO
                    Return mConcepto.ParseTexto(strArrData, Me)
                Case "~P"
                    Return True
                Case "~L"
                    Return True
                Case "~Q"
                    Return True
                Case "~J"
                    Return True
                Case "~W"
                    Return True
                Case "~G"
                    Return True
                Case "~E"
                    Return True
                Case "~O"
                    Return True
                Case "~X"
                    Return True
                Case "~M"
                    Return mMedicion.Parse(strArrData, Me)
                Case "~N"
                    Return True
                Case "~A"
                    Return True
                Case "~B"
                    Return True
                Case "~F" '--> TIEMPOS
                    Return True
                Case Else
                    ' Unknown tags succeed without effect, so unrecognised record kinds do not
                    ' stop parsing.
                    Return True
            End Select


        Else

            Return True

        End If

    End Function

    ''' <summary>
    ''' Holds the value read from the ~K record.
    ''' </summary>
    Friend Class BDC3Coeficientes
        Public Sub New()

        End Sub

        Private mStrDivisa As String
        Friend Property StrDivisa As String
            Get
                Return mStrDivisa
            End Get
            Set(Value As String)
                mStrDivisa = Value
            End Set
        End Property

        ''' <summary>
        ''' Takes field 3 when the record has at least four fields, otherwise field 1, and stores
        ''' the item just before the last "\"-separated one.
        ''' </summary>
        Friend Function Parse(pRecord() As String, pBDC3 As Bc3Document) As Boolean

            Dim strArrDatos() As String

            If UBound(pRecord) >= 3 Then
                strArrDatos = Split(pRecord(3), "\")
            Else
                strArrDatos = Split(pRecord(1), "\")
            End If

            ' Example: field "a\b\c\" splits into "a", "b", "c" and "", UBound 3, so item 2, "c",
            ' is stored. A field with no "\" gives index -1 and raises an exception. Each ~K
            ' record replaces the previous value.
            pBDC3.Coeficientes.StrDivisa = strArrDatos(UBound(strArrDatos) - 1)

            Return True

        End Function

    End Class

    ''' <summary>
    ''' One concept from a ~C record, with children from ~D records, text from ~T and measurements
    ''' from ~M. StrCodigos, StrUnidad, StrResumen, SngPrecios and StrFechas come from successive ~C
    ''' fields and stay Nothing when the record stops early.
    ''' </summary>
    Friend Class BDC3Concepto
        Public Sub New()

        End Sub

        Private mStrCodigos() As String
        Friend Property StrCodigos As String()
            Get
                Return mStrCodigos
            End Get
            Set(Value As String())
                mStrCodigos = Value
            End Set
        End Property

        Private mStrClase As String
        Friend Property StrClase As String
            Get
                Return mStrClase
            End Get
            Set(Value As String)
                mStrClase = Value
            End Set
        End Property

        Private mStrUnidad As String
        Friend Property StrUnidad As String
            Get
                Return mStrUnidad
            End Get
            Set(Value As String)
                mStrUnidad = Value
            End Set
        End Property

        Private mStrResumen As String
        Friend Property StrResumen As String
            Get
                Return mStrResumen
            End Get
            Set(Value As String)
                mStrResumen = Value
            End Set
        End Property

        Private mSngPrecios() As Single
        Friend Property SngPrecios As Single()
            Get
                Return mSngPrecios
            End Get
            Set(Value As Single())
                mSngPrecios = Value
            End Set
        End Property

        Private mStrFechas() As String
        Friend Property StrFechas As String()
            Get
                Return mStrFechas
            End Get
            Set(Value As String())
                mStrFechas = Value
            End Set
        End Property

        Private mBytTipo As Byte
        Friend Property BytTipo As Byte
            Get
                Return mBytTipo
            End Get
            Set(Value As Byte)

                mBytTipo = Value

                ' StrClase is only filled while empty, so a class set earlier by FillCodigos
                ' ("Raiz", "Capitulo" or "Entidad#Concepto") is kept. Values above 5 leave an
                ' empty class empty.
                If Len(Me.StrClase) = 0 Then
                    Select Case Value
                        Case 0
                            Me.StrClase = "Sin clasificar"
                        Case 1
                            Me.StrClase = "Mano de obra"
                        Case 2
                            Me.StrClase = "Maquinaria y medios auxiliares"
                        Case 3
                            Me.StrClase = "Materiales"
                        Case 4
                            Me.StrClase = "Componentes adicionales de residuo"
                        Case 5
                            Me.StrClase = "Clasificación de residuo"
                    End Select
                End If

            End Set
        End Property

        ''' <summary>
        ''' Children in the order their ~D triples were read. Each names a concept by code, resolved
        ''' through FindConcepto when the tree is rendered.
        ''' </summary>
        Private mHijos As New List(Of BDC3Descomposicion)
        Friend Property Hijos As List(Of BDC3Descomposicion)
            Get
                Return mHijos
            End Get
            Set(value As List(Of BDC3Descomposicion))
                mHijos = value
            End Set
        End Property

        Private mStrTexto As String
        Friend Property StrTexto As String
            Get
                Return mStrTexto
            End Get
            Set(value As String)
                mStrTexto = value
            End Set
        End Property

        Private mMediciones As New List(Of BDC3Medicion)
        Friend Property Mediciones As List(Of BDC3Medicion)
            Get
                Return mMediciones
            End Get
            Set(value As List(Of BDC3Medicion))
                mMediciones = value
            End Set
        End Property

        ''' <summary>
        ''' Depth in the rendered tree. FillCodigos sets 0 for a root, and AsString overwrites each
        ''' child's level with its parent's plus one every time it walks it.
        ''' </summary>
        Private mBytLevel As Byte
        Friend Property BytLevel As Byte
            Get
                Return mBytLevel
            End Get
            Set(Value As Byte)
                mBytLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' Splits the code field on "\" and classifies the first code by its '#' marks.
        ''' </summary>
        Friend Sub FillCodigos(pStr As String)

            Me.StrCodigos = Split(pStr, "\")

            ' Example: "A##" becomes class "Raiz", code "A", level 0; "A#" becomes "Capitulo",
            ' code "A"; "X#Y" keeps its code and becomes "Entidad#Concepto"; "Y" gets an empty
            ' class that the BytTipo setter may fill later. The "##" test must come first, since
            ' "A##" also ends in "#".
            If Right$(Me.StrCodigos(0), 2) = "##" Then
                Me.StrClase = "Raiz"
                ' Replace removes every '#', not only trailing ones: "A#B#" is stored as "AB".
                Me.StrCodigos(0) = Replace(Me.StrCodigos(0), "#", "")
                Me.BytLevel = 0
            ElseIf Right$(Me.StrCodigos(0), 1) = "#" Then
                Me.StrClase = "Capitulo"
                Me.StrCodigos(0) = Replace(Me.StrCodigos(0), "#", "")
            ElseIf InStr(1, Me.StrCodigos(0), "#") > 0 Then
                Me.StrClase = "Entidad#Concepto"
            Else
                Me.StrClase = ""
            End If

        End Sub

        ''' <summary>
        ''' Converts each "\"-separated price with Regional.CSafeSng into an array of the same
        ''' length. A trailing "\" adds one more element, converted from an empty string.
        ''' </summary>
        Friend Sub FillPrecios(pStr As String)

            Dim strPrecios() As String = Split(pStr, "\")
            Dim intP As Integer

            ReDim Me.SngPrecios(UBound(strPrecios))

            For intP = 0 To UBound(strPrecios)
                Me.SngPrecios(intP) = Regional.CSafeSng(strPrecios(intP))
            Next intP

        End Sub

        Friend Sub FillFechas(pStr As String)

            Me.StrFechas = Split(pStr, "\")

        End Sub


        ''' <summary>
        ''' Reads code, factor and yield triples into new Hijos entries, appending to any already
        ''' there, so two ~D records for one concept add both sets.
        ''' </summary>
        Friend Sub FillHijos(pStr As String)

            Dim strArrHijos() As String = Split(pStr, "\")
            Dim lngP As Long

            ' The bound UBound - 1 drops the empty item after the closing "\". Example:
            ' "B\1\2.5\C\\3\" splits into seven items, UBound 6, so lngP takes 0 and 3, giving
            ' child B (factor 1, yield 2.5) and child C (empty factor field, yield 3).
            For lngP = 0 To UBound(strArrHijos) - 1 Step 3
                Dim mDescomposicion As New BDC3Descomposicion
                mDescomposicion.StrCodigo = strArrHijos(lngP)
                mDescomposicion.SngFactor = Regional.CSafeSng(strArrHijos(lngP + 1))
                mDescomposicion.SngRendimiento = Regional.CSafeSng(strArrHijos(lngP + 2))
                Me.Hijos.Add(mDescomposicion)
            Next lngP

        End Sub

        ''' <summary>
        ''' Defaults to the first code, the one FillCodigos cleaned of '#' marks and the one
        ''' FindConcepto compares.
        ''' </summary>
        Friend Function StrCodigo(Optional pIdx As Long = 0) As String
            Return Me.StrCodigos(pIdx)
        End Function

        Friend Function GetChild(pIdx As Long) As BDC3Descomposicion
            Return Me.Hijos.Item(pIdx)
        End Function


        ''' <summary>
        ''' Reads fields in order: codes, unit, summary, prices, dates, type. Each field is read
        ''' only if the record reaches it, so a short record leaves later properties unset. The
        ''' concept is added whenever a code field exists, even if another with the same code is
        ''' already present.
        ''' </summary>
        Friend Function Parse(pRecord() As String, pBDC3 As Bc3Document) As Boolean

            Dim mConcepto As New BDC3Concepto
            Dim lngU As Long

            lngU = UBound(pRecord)

            If lngU >= 1 Then
                With mConcepto
                    .FillCodigos(pRecord(1))
                    If lngU >= 2 Then
                        ' Superscript two and three in units become plain digits, so "m²" is
                        ' stored as "m2".
                        .StrUnidad = pRecord(2).Replace("²", "2").Replace("³", "3")
                        If lngU >= 3 Then
                            .StrResumen = pRecord(3)
                            If lngU >= 4 Then
                                .FillPrecios(pRecord(4))
                                If lngU >= 5 Then
                                    .FillFechas(pRecord(5))
                                    If lngU >= 6 Then
                                        ' This runs after FillCodigos on purpose: the BytTipo
                                        ' setter only fills StrClase when it is still empty, so
                                        ' "Raiz" and "Capitulo" are kept. An empty type field,
                                        ' as chapters often have, leaves BytTipo at 0; another
                                        ' is converted to Byte implicitly.
                                        If Len(pRecord(6)) > 0 Then
                                            .BytTipo = pRecord(6)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
                pBDC3.Conceptos.Add(mConcepto)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Puts field 2 into StrTexto of the concept named in field 1, replacing any earlier text.
        ''' A text for an unknown code is dropped.
        ''' </summary>
        Friend Function ParseTexto(pRecord() As String, pBDC3 As Bc3Document) As Boolean

            If UBound(pRecord) >= 2 Then
                Dim mConcepto As BDC3Concepto

                mConcepto = pBDC3.FindConcepto(pRecord(1), "")
                If Not mConcepto Is Nothing Then
                    mConcepto.StrTexto = pRecord(2)
                End If
            End If

            Return True

        End Function


        ''' <summary>
        ''' Returns True for concepts without children when pBolAlsoUnitary is False. Otherwise only
        ''' the root and chapter classes return True and every other class returns False.
        ''' </summary>
        Friend Function Store(pBolAlsoUnitary As Boolean, pBDC3 As Bc3Document) As Boolean

            If Me.Hijos.Count > 0 Or pBolAlsoUnitary = True Then
                Select Case StrClase
                    Case "Raiz"
                        Return True
                    Case "Capitulo"
                        Return True
                    Case Else
                        Return False
                End Select
            Else
                Return True
            End If


        End Function

        ''' <summary>
        ''' Builds a line "[level] [class] [unit] [code] [summary]", then appends, depth first, the
        ''' output of each child found by code. Children are called with pBolAlsoUnitary True so
        ''' that leaf children print too. With False, a concept without children returns an empty
        ''' string.
        ''' </summary>
        Friend Function AsString(pBolAlsoUnitary As Boolean, pBDC3 As Bc3Document) As String

            Dim I As Long
            Dim mConcepto As BDC3Concepto
            Dim strTextResult As String = ""

            If Me.Hijos.Count > 0 Or pBolAlsoUnitary = True Then

                strTextResult = "[" & Me.BytLevel & "] [" & Me.StrClase & "] [" & Me.StrUnidad & "] [" & Me.StrCodigo(0) & "] [" & Me.StrResumen & "]" & vbCrLf

                For I = 0 To Me.Hijos.Count - 1
                    ' Children whose code matches no concept are skipped silently.
                    mConcepto = pBDC3.FindConcepto(Me.GetChild(I).StrCodigo)
                    If Not mConcepto Is Nothing Then
                        ' The child's stored level is overwritten before it prints. Example: root
                        ' A at level 0 with chapter B holding C gives lines for A at 0, B at 1 and
                        ' C at 2. A later walk from another parent can change them again.
                        mConcepto.BytLevel = Me.BytLevel + 1
                        strTextResult = strTextResult & mConcepto.AsString(True, pBDC3)
                    End If
                Next I

            End If

            mConcepto = Nothing

            Return strTextResult

        End Function


    End Class

    ''' <summary>
    ''' One child entry of a concept: its code, factor and yield, read from ~D triples by FillHijos.
    ''' </summary>
    Friend Class BDC3Descomposicion
        Public Sub New()

        End Sub

        Private mStrCodigo As String
        Friend Property StrCodigo As String
            Get
                Return mStrCodigo
            End Get
            Set(value As String)
                mStrCodigo = value
            End Set
        End Property

        Private mSngFactor As Single
        Friend Property SngFactor As Single
            Get
                Return mSngFactor
            End Get
            Set(value As Single)
                mSngFactor = value
            End Set
        End Property

        Private mSngRendimiento As Single
        Friend Property SngRendimiento As Single
            Get
                Return mSngRendimiento
            End Get
            Set(value As Single)
                mSngRendimiento = value
            End Set
        End Property

        Private mStrCodigoPorcentaje As String
        Friend Property StrCodigoPorcentaje As String
            Get
                Return mStrCodigoPorcentaje
            End Get
            Set(Value As String)
                mStrCodigoPorcentaje = Value
            End Set
        End Property


        ''' <summary>
        ''' Attaches the children in field 2 to the concept named in field 1. With fewer than three
        ''' fields or an unknown parent nothing happens, and the result is True either way. The
        ''' instance this runs on is not filled.
        ''' </summary>
        Friend Function Parse(pRecord() As String, pBDC3 As Bc3Document) As Boolean

            If UBound(pRecord) >= 2 Then

                Dim mConcepto As BDC3Concepto

                mConcepto = pBDC3.FindConcepto(pRecord(1), "")

                If Not mConcepto Is Nothing Then mConcepto.FillHijos(pRecord(2))

            End If

            Return True

        End Function

    End Class

    ''' <summary>
    ''' One measurement from a ~M record, attached to the concept named by its child code, with its
    ''' position list, total and lines.
    ''' </summary>
    Friend Class BDC3Medicion
        Public Sub New()

        End Sub

        Private mStrPadre As String
        Friend Property StrPadre As String
            Get
                Return mStrPadre
            End Get
            Set(value As String)
                mStrPadre = value
            End Set
        End Property

        Private mStrHijo As String
        Friend Property StrHijo As String
            Get
                Return mStrHijo
            End Get
            Set(value As String)
                mStrHijo = value
            End Set
        End Property


        Private mIntPosiciones() As Integer
        Friend Property IntPosiciones As Integer()
            Get
                Return mIntPosiciones
            End Get
            Set(Value As Integer())
                mIntPosiciones = Value
            End Set
        End Property

        Private mSngMedicionTotal As Single
        Friend Property SngMedicionTotal As Single
            Get
                Return mSngMedicionTotal
            End Get
            Set(value As Single)
                mSngMedicionTotal = value
            End Set
        End Property

        Private mLineas As New List(Of BDC3LineaMedicion)
        Friend Property Lineas As List(Of BDC3LineaMedicion)
            Get
                Return mLineas
            End Get
            Set(value As List(Of BDC3LineaMedicion))
                mLineas = value
            End Set
        End Property

        Private mStrEtiqueta As String
        Friend Property StrEtiqueta As String
            Get
                Return mStrEtiqueta
            End Get
            Set(value As String)
                mStrEtiqueta = value
            End Set
        End Property

        ''' <summary>
        ''' Converts "\"-separated positions to Integer, dropping the last item, which a closing "\"
        ''' leaves empty.
        ''' </summary>
        Friend Sub FillPosiciones(pStr As String)

            Dim strArrPosiciones() As String = Split(pStr, "\")
            Dim lngP As Long

            ' Example: "1\2\" splits into "1", "2" and "", UBound 2, so the array gets indexes 0
            ' to 1 holding 1 and 2. An empty field splits into one item and gives an empty array.
            ' Items go through implicit String to Integer conversion, so a non-numeric one raises
            ' an exception.
            ReDim Me.IntPosiciones(UBound(strArrPosiciones) - 1)

            For lngP = 0 To UBound(Me.IntPosiciones)
                Me.IntPosiciones(lngP) = strArrPosiciones(lngP)
            Next lngP

        End Sub

        ''' <summary>
        ''' Reads groups of six items into BytTipo, StrComentario, SngUnidades, SngLongitud,
        ''' SngLatitud and SngAltura. Empty numeric items are skipped, leaving those properties at
        ''' 0, which SngLineaMedicionTotal then treats as absent.
        ''' </summary>
        Friend Sub FillLineas(pStr As String)

            Dim strArrLinea() As String = Split(pStr, "\")
            Dim lngP As Long

            ' As in FillHijos, UBound - 1 drops the item after the closing "\". Example:
            ' "\a\2\3\\\" splits into seven items, UBound 6, so one line is read with units 2,
            ' length 3 and the rest 0.
            For lngP = 0 To UBound(strArrLinea) - 1 Step 6

                Dim mLinea As New BDC3LineaMedicion

                With mLinea
                    If Len(strArrLinea(lngP)) > 0 Then
                        ' A non-empty type goes through implicit conversion to Byte.
                        .BytTipo = strArrLinea(lngP)
                    End If
                    .StrComentario = strArrLinea(lngP + 1)
                    If Len(strArrLinea(lngP + 2)) > 0 Then
                        .SngUnidades = Regional.CSafeSng(strArrLinea(lngP + 2))
                    End If
                    If Len(strArrLinea(lngP + 3)) > 0 Then
                        .SngLongitud = Regional.CSafeSng(strArrLinea(lngP + 3))
                    End If
                    If Len(strArrLinea(lngP + 4)) > 0 Then
                        .SngLatitud = Regional.CSafeSng(strArrLinea(lngP + 4))
                    End If
                    If Len(strArrLinea(lngP + 5)) > 0 Then
                        .SngAltura = Regional.CSafeSng(strArrLinea(lngP + 5))
                    End If
                End With


                Me.Lineas.Add(mLinea)
            Next lngP

        End Sub

        ''' <summary>
        ''' Fills a new measurement from fields 1 to 5, reading each only if the record reaches it.
        ''' It then adds the measurement to the Mediciones of the concept found by the child code.
        ''' </summary>
        Friend Function Parse(pRecord() As String, ByRef pBDC3 As Bc3Document) As Boolean

            Dim mMedicion As New BDC3Medicion
            Dim lngU As Long

            lngU = UBound(pRecord)

            If lngU >= 1 Then
                With mMedicion

                    ' Field 1 is either "parent\child" or a child code alone; in the latter case
                    ' StrPadre stays Nothing. Only the first two items of the split are used.
                    If InStr(1, pRecord(1), "\") > 0 Then
                        .StrPadre = Split(pRecord(1), "\")(0)
                        .StrHijo = Split(pRecord(1), "\")(1)
                    Else
                        .StrHijo = pRecord(1)
                    End If

                    If lngU >= 2 Then
                        .FillPosiciones(pRecord(2))
                        If lngU >= 3 Then
                            .SngMedicionTotal = Regional.CSafeSng(pRecord(3))
                            If lngU >= 4 Then
                                .FillLineas(pRecord(4))
                                If lngU >= 5 Then
                                    .StrEtiqueta = pRecord(5)
                                End If
                            End If
                        End If
                    End If
                End With

                Dim mConceptoHijo As BDC3Concepto
                ' The lookup uses the child code alone, so measurements of one concept under
                ' different parents share one list. If no concept matches, the next line raises an
                ' exception, which ParseFile turns into False.
                mConceptoHijo = pBDC3.FindConcepto(mMedicion.StrHijo)
                mConceptoHijo.Mediciones.Add(mMedicion)

                Return True

            End If

            Return False

        End Function

        ''' <summary>
        ''' Adds this instance to the Mediciones of the concept named by StrHijo. As in Parse, an
        ''' unknown code raises an exception.
        ''' </summary>
        Private Function AttachToConcepto(ByRef pBDC3 As Bc3Document) As Boolean
            Dim mConcepto As BDC3Concepto
            mConcepto = pBDC3.FindConcepto(Me.StrHijo)
            mConcepto.Mediciones.Add(Me)
            Return True
        End Function

    End Class

    ''' <summary>
    ''' One line of a measurement as read by FillLineas.
    ''' </summary>
    Friend Class BDC3LineaMedicion
        Public Sub New()

        End Sub

        Private mBytTipo As Byte
        Friend Property BytTipo As Byte
            Get
                Return mBytTipo
            End Get
            Set(value As Byte)
                mBytTipo = value
            End Set
        End Property

        Private mStrComentario As String
        Friend Property StrComentario As String
            Get
                Return mStrComentario
            End Get
            Set(value As String)
                mStrComentario = value
            End Set
        End Property

        Private mSngUnidades As Single
        Friend Property SngUnidades As Single
            Get
                Return mSngUnidades
            End Get
            Set(value As Single)
                mSngUnidades = value
            End Set
        End Property

        Private mSngLongitud As Single
        Friend Property SngLongitud As Single
            Get
                Return mSngLongitud
            End Get
            Set(value As Single)
                mSngLongitud = value
            End Set
        End Property

        Private mSngLatitud As Single
        Friend Property SngLatitud As Single
            Get
                Return mSngLatitud
            End Get
            Set(value As Single)
                mSngLatitud = value
            End Set
        End Property

        Private mSngAltura As Single
        Friend Property SngAltura As Single
            Get
                Return mSngAltura
            End Get
            Set(value As Single)
                mSngAltura = value
            End Set
        End Property

        ''' <summary>
        ''' Multiplies the non-zero values among SngUnidades, SngLongitud, SngLatitud and SngAltura,
        ''' starting from 1. A zero or blank value counts as absent rather than zeroing the product.
        ''' Example: units 2, length 3 and the others 0 gives 6; all four at 0 gives 1.
        ''' </summary>
        Friend ReadOnly Property SngLineaMedicionTotal As Single
            Get
                SngLineaMedicionTotal = 1

                If Me.mSngUnidades <> 0 Then SngLineaMedicionTotal = SngLineaMedicionTotal * Me.mSngUnidades
                If Me.mSngLongitud <> 0 Then SngLineaMedicionTotal = SngLineaMedicionTotal * Me.mSngLongitud
                If Me.mSngLatitud <> 0 Then SngLineaMedicionTotal = SngLineaMedicionTotal * Me.mSngLatitud
                If Me.mSngAltura <> 0 Then SngLineaMedicionTotal = SngLineaMedicionTotal * Me.mSngAltura

            End Get
        End Property

    End Class

End Class
