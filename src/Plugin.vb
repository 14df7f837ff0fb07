' Three host events (object placed, object finished and generic scene finish) are handled the same
' way. Each one creates KDSDK Appli, Scene and Catalog COM objects with CreateObject and opens a
' session from the call-parameter block, then ends the session and clears the shared objects in a
' Finally block. Inside a session it reloads the catalog settings from INI files and skips objects
' whose catalog code differs from the configured one. For matching objects it reads the block
' type, model and sizes, then dispatches by block type to a ProcesaVitrinas instance that lives
' for one event. ListaTablaCristales is a list of TablaCristales rows of group, width and height
' strings, and each row keeps a reference to its list.
Imports System.Windows.Forms

#Region "Clases definidas para la tabla de medidas"
''' <summary>
''' Not exposed to COM; the list keeps the catalog object and session id it was built with.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ListaTablaCristales
    Inherits List(Of TablaCristales)

    Dim _Catalog As Object
    Dim _GlSessionId As Long

    ''' <summary>
    ''' The fields are assigned before CargaTablaCristales runs, so that step can reach the catalog
    ''' and session.
    ''' </summary>
    Public Sub New(ByVal catalog As Object, ByVal sessionId As Long)
        'Creator
        _Catalog = catalog
        _GlSessionId = sessionId
        'Lista  TablaCristales
        CargaTablaCristales()
    End Sub

    Private Sub CargaTablaCristales()
        Dim sRankTable As String = "@TABLA CRISTALES"
    End Sub
    ''' <summary>
    ''' Overload beside the inherited Add(TablaCristales) that builds the row from three strings
    ''' with this list as parent. Values are kept exactly as given, so an empty or non-numeric width
    ''' goes in unchanged.
    ''' </summary>
    Public Sub Add(ByVal grupo As String, ByVal ancho As String, ByVal alto As String)
        MyBase.Add(New TablaCristales(Me, grupo, ancho, alto))
    End Sub
End Class

''' <summary>
''' A single row holding a group, a width and a height as strings, plus the list that owns it.
''' </summary>
Public Class TablaCristales
    Dim _ListaTablaCristales As ListaTablaCristales
    Dim _Grupo As String
    Dim _Ancho As String
    Dim _Alto As String

    Public Sub New(ByVal padre As ListaTablaCristales, ByVal grupo As String, ByVal ancho As String, ByVal alto As String)
        _Grupo = grupo
        _Ancho = ancho
        _Alto = alto
        ' padre is stored as passed; a row built directly with Nothing has no owner.
        _ListaTablaCristales = padre
    End Sub

    Public Property Grupo() As String
        Get
            Return _Grupo
        End Get
        Set(ByVal Value As String)
            _Grupo = Value
        End Set
    End Property
    Public Property Ancho() As String
        Get
            Return _Ancho
        End Get
        Set(ByVal Value As String)
            _Ancho = Value
        End Set
    End Property
    Public Property Alto() As String
        Get
            Return _Alto
        End Get
        Set(ByVal Value As String)
            _Alto = Value
        End Set
    End Property
End Class
#End Region


'*****************************************************************************************************************
Partial Public Class Plugin
    ''' <summary>
    ''' These are shared by all Plugin instances. Each handler replaces them with fresh COM objects
    ''' and sets them to Nothing in its Finally, so they are only usable while a handler runs.
    ''' </summary>
    Private Shared _GoAppli As Object
    Private Shared _GoScene As Object
    Private Shared _GoCatalog As Object
    ''' <summary>
    ''' Session id from StartSessionFromCallParams; handlers skip all processing when it is 0.
    ''' </summary>
    Private Shared _GlSessionId As Integer

    Private Shared _LCallParamsBlock As Long

    ''' <summary>
    ''' Filled by CargaConfig on every event; _CatalogCode is the value CheckCatalogoWelnotro
    ''' compares against.
    ''' </summary>
    Dim _ConfigFile As IniFile
    Dim _CatalogCode As String
    Dim _CatalogName As String
    Dim _Password As String

    ''' <summary>
    ''' Created lazily by the dispatch functions and dropped in each handler's Finally, so it lives
    ''' for one event only.
    ''' </summary>
    Dim _ProcesaVitrinas As ProcesaVitrinas
    Private codObjeto As String
    ''' <summary>
    ''' Set by Inicializa from one object; the dispatch functions read them right after to choose a
    ''' branch.
    ''' </summary>
    Private codObjetoBloque As String
    Private codModelo As String
    Private rankTable As Long
    ''' <summary>
    ''' Sizes are kept as the text ObjectGetInfo returns, and any arithmetic on them relies on VB's
    ''' implicit conversion.
    ''' </summary>
    Private lTabla, pTabla, aTabla As String

    Public Shared Property GoAppli() As Object
        Get
            Return _GoAppli
        End Get
        Set(ByVal value As Object)
            _GoAppli = value
        End Set
    End Property

    Public Shared Property GoScene() As Object
        Get
            Return _GoScene
        End Get
        Set(ByVal value As Object)
            _GoScene = value
        End Set
    End Property

    Public Shared Property GoCatalog() As Object
        Get
            Return _GoCatalog
        End Get
        Set(ByVal value As Object)
            _GoCatalog = value
        End Set
    End Property

    Public Shared Property GlSessionId() As Integer
        Get
            Return _GlSessionId
        End Get
        Set(ByVal value As Integer)
            _GlSessionId = value
        End Set
    End Property

    ''' <summary>
    ''' Works on object id -2 instead of scanning the scene and passes auxd = 1. The processing
    ''' result is not checked, and the function returns True either way.
    ''' </summary>
    Public Function OnObjectPlaceAfter(ByVal lCallParamsBlock As Integer) As Boolean
        Dim sCatalogCode As String
        Dim bRet As Boolean
        Dim bFin As Boolean

        ' Instantiation of the Kdsdk interfaces
        GoAppli = CreateObject("KDSDK.Appli")
        GoScene = CreateObject("KDSDK.Scene")
        GoCatalog = CreateObject("KDSDK.Catalog")

        ' Session opening for plugin
        GlSessionId = GoAppli.StartSessionFromCallParams(lCallParamsBlock)

        ' A model code left from an earlier event must not raise the Gola warning below.
        codModelo = String.Empty

        ' The session is ended and the shared objects cleared even when processing throws.
        Try
            If GlSessionId <> 0 Then
                'obtener codigo del catalogo
                sCatalogCode = GoScene.ObjectGetInfo(GlSessionId, -2, Kdsdk.ObjectInfo.kObjectInfoCatalogCode)

                'Leer fichero de aplicacion
                Call CargaConfig()

                ' CargaConfig must run first because it sets the code compared here.
                If (CheckCatalogoWelnotro(sCatalogCode)) Then
                    Call Inicializa(-2)

                    bRet = ProcesaVitrinasSegunTipo(lCallParamsBlock, 1)
                End If
            End If

            ' codModelo is set only by Inicializa above, so the warning is for this placed part alone.
            Select Case codModelo
                Case "1GL", "2GL", "7GL", "8GL", "13GL", "14GL", "234GL", "235GL", "236GL", "19GL", "20GL", "25GL", "26GL", "32GL", "66GL", "1071GL", "1131GL", "134GL", "137GL", "MAGL", "MEGL", "R7GL", "YEGL"
                    MessageBox.Show("Tirador Gola no presupuestado." + vbCrLf + "Introduzca el tirador correspondiente del capítulo 'Tirador Gola' junto con los accesorios.", "¡¡ATENCION!!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Select
        Finally
            ' Clearing _ProcesaVitrinas makes the next event build a new instance with its own
            ' session and sizes.
            bFin = GoAppli.EndSession(GlSessionId)
            GoAppli = Nothing
            GoScene = Nothing
            GoCatalog = Nothing
            _ProcesaVitrinas = Nothing
        End Try

        ' Return true to clear object place operation
        Return True
    End Function

    ''' <summary>
    ''' Same flow as the place event, but it passes auxd = 2 and shows no Gola warning.
    ''' </summary>
    Public Function OnObjectFinishesAfter(ByVal lCallParamsBlock As Long) As Boolean
        Dim sCatalogCode As String
        Dim bRet As Boolean
        Dim bFin As Boolean

        ' Instantiation of the Kdsdk interfaces

        GoAppli = CreateObject("KDSDK.Appli")
        GoScene = CreateObject("KDSDK.Scene")
        GoCatalog = CreateObject("KDSDK.Catalog")

        ' Session opening for plugin

        GlSessionId = GoAppli.StartSessionFromCallParams(lCallParamsBlock)

        Try
            If GlSessionId <> 0 Then
                'obtener codigo del catalogo
                sCatalogCode = GoScene.ObjectGetInfo(GlSessionId, -2, Kdsdk.ObjectInfo.kObjectInfoCatalogCode)

                'Leer fichero de aplicacion
                Call CargaConfig()

                If (CheckCatalogoWelnotro(sCatalogCode)) Then
                    Call Inicializa(-2)

                    bRet = ProcesaVitrinasSegunTipo(lCallParamsBlock, 2)
                End If
            End If
        Finally
            bFin = GoAppli.EndSession(GlSessionId)
            GoAppli = Nothing
            GoScene = Nothing
            GoCatalog = Nothing
            _ProcesaVitrinas = Nothing
        End Try

        ' Return true to clear object place operation
        Return True
    End Function


    ''' <summary>
    ''' Walks every object in the scene instead of a single one. Each object with the configured
    ''' catalog code goes to ProcesaVitrinaSegunTipoAG with auxd = 1.
    ''' </summary>
    Public Function OnSceneGenericFinishesAfter(ByVal lCallParamsBlock As Long) As Boolean
        Dim sCatalogCode As String
        Dim bRet As Boolean
        Dim bFin As Boolean
        Dim i, lNumObjetos, lObjectId As Long

        GoAppli = CreateObject("KDSDK.Appli")
        GoScene = CreateObject("KDSDK.Scene")
        GoCatalog = CreateObject("KDSDK.Catalog")

        GlSessionId = GoAppli.StartSessionFromCallParams(lCallParamsBlock)

        Try
            ' The Integer id is converted to Boolean, so any nonzero id counts as an open session,
            ' like the <> 0 tests elsewhere.
            If GlSessionId Then
                lNumObjetos = GoScene.SceneGetObjectsNb(GlSessionId)

                If lNumObjetos > 0 Then

                    ' Extract object codes
                    Call CargaConfig()

                    ' Indices 1 to lNumObjetos are passed to SceneGetObjectId.
                    For i = 1 To lNumObjetos
                        lObjectId = GoScene.SceneGetObjectId(GlSessionId, i)

                        sCatalogCode = GoScene.ObjectGetInfo(GlSessionId, lObjectId, Kdsdk.ObjectInfo.kObjectInfoCatalogCode)

                        ' Objects without a catalog code are skipped before the comparison.
                        If Not String.IsNullOrEmpty(sCatalogCode) Then
                            If (CheckCatalogoWelnotro(sCatalogCode)) Then
                                ' The ProcesaVitrinas instance built for the first matching object
                                ' is reused for the rest of the loop. Later objects' sizes reach
                                ' it only through the method arguments.
                                bRet = ProcesaVitrinaSegunTipoAG(lCallParamsBlock, 1, lObjectId)
                            End If
                        End If

                    Next
                End If
            End If
        Finally
            bFin = GoAppli.EndSession(GlSessionId)
            GoAppli = Nothing
            GoScene = Nothing
            GoCatalog = Nothing
            _ProcesaVitrinas = Nothing
        End Try

        ' Return true to clear object place operation
        Return True
    End Function

    ''' <summary>
    ''' Compares the whole code string, so "570" matches "570" but not "0570" or "570 ".
    ''' </summary>
    Private Function CheckCatalogoWelnotro(ByVal catalogCode As String) As Boolean
        'Comprobación que el catálogo cargado es el de Welnotro
        Return (catalogCode = _CatalogCode)
    End Function

    ''' <summary>
    ''' Reads the catalog name, code and password from section Configuracion of lorravel.ini, and
    ''' the catalogs folder from section InSitu of space.ini.
    ''' </summary>
    Private Sub CargaConfig()
        Dim sCatalogCode As String
        Dim sCatalogName As String
        Dim sPassword As String

        _ConfigFile = New IniFile("Plugins\lorravel\lorravel.ini")
        Dim vConf = New IniFile("space.ini")

        sCatalogName = _ConfigFile.Read("Catalogo", "Configuracion")
        sCatalogCode = _ConfigFile.Read("CatalogoCodigo", "Configuracion")
        sPassword = _ConfigFile.Read("CatalogoPassword", "Configuracion")
        ' The stored password is Base64 of Base64, so it is decoded twice; the default branch
        ' encodes twice before writing for the same reason.
        sPassword = Encoder.Base64Decode(sPassword)
        sPassword = Encoder.Base64Decode(sPassword)
        Dim sPath As String = vConf.Read("CatalogsDir", "InSitu")
        ' With no catalog name configured, defaults are built and written back, so later calls
        ' take them from the file instead of this branch. For example, CatalogsDir "Cats" gives
        ' "Cats\brivevel18.cat", and an empty CatalogsDir gives "\brivevel18.cat".
        If String.IsNullOrEmpty(sCatalogName) Then
            'normalmente plugin se ejecuta en modo catalogo en el server
            'por lo tanto, fijamos los parámetros del catálogo
            sCatalogName = sPath + "\brivevel18.cat"

            sCatalogCode = "570"

            sPassword = "CATALOG_PASSWORD"

            _ConfigFile.Write("Catalogo", sCatalogName, "Configuracion")

            _ConfigFile.Write("CatalogoCodigo", sCatalogCode, "Configuracion")

            sPassword = Encoder.Base64Encode(sPassword)
            sPassword = Encoder.Base64Encode(sPassword)
            _ConfigFile.Write("CatalogoPassword", sPassword, "Configuracion")
        End If

        ' Both branches end here, so the fields always hold what this call just read or wrote.
        _CatalogCode = sCatalogCode
        _CatalogName = sCatalogName
        _Password = sPassword
    End Sub

    ''' <summary>
    ''' Reads the block code, model code and sizes of the object that the processing works on.
    ''' </summary>
    Private Sub Inicializa(ByVal lObjectId As Long)
        ' All five values come from the same object id, and callers choose their branch from
        ' codObjetoBloque right after.
        codObjetoBloque = GoScene.ObjectGetInfo(GlSessionId, lObjectId, Kdsdk.ObjectInfo.INFO_TYPENAME)
        codModelo = GoScene.ObjectGetInfo(GlSessionId, lObjectId, Kdsdk.ObjectInfo.INFO_MODEL)
        lTabla = GoScene.ObjectGetInfo(GlSessionId, lObjectId, Kdsdk.ObjectInfo.INFO_WIDTH)
        pTabla = GoScene.ObjectGetInfo(GlSessionId, lObjectId, Kdsdk.ObjectInfo.INFO_DEPTH)
        aTabla = GoScene.ObjectGetInfo(GlSessionId, lObjectId, Kdsdk.ObjectInfo.INFO_HEIGHT)
    End Sub


    ''' <summary>
    ''' Counts the children of object -2 with a third argument of 0, then dispatches on block type
    ''' and passes auxd through unchanged. Any other block type does nothing, and True is still
    ''' returned.
    ''' </summary>
    Public Function ProcesaVitrinasSegunTipo(ByVal lCallParamsBlock As Long, ByVal auxd As Long) As Boolean
        Dim lSceneObjectsNb As Integer

        lSceneObjectsNb = GoScene.ObjectGetChildrenNb(GlSessionId, -2, 0)

        Call Inicializa(-2)

        If _ProcesaVitrinas Is Nothing Then
            ' The sizes passed to the constructor are those of the first object handled in this
            ' event.
            _ProcesaVitrinas = New ProcesaVitrinas(GoCatalog, GoScene, GlSessionId, aTabla, lTabla)
        End If

        Select Case codObjetoBloque
            Case "VITRINA", "VITRINAG"
                _ProcesaVitrinas.Vitrina(lSceneObjectsNb, auxd, codModelo, aTabla, lTabla)
            Case "VITRINA2"
                _ProcesaVitrinas.Vitrina2(lSceneObjectsNb, auxd, codModelo, aTabla, lTabla)
            Case "VITRINA3"
                _ProcesaVitrinas.Vitrina3(lSceneObjectsNb, auxd, codModelo, aTabla, lTabla)
            ' These frame codes reach Vitrina3b with the sizes only, without child count, auxd or
            ' model.
            Case "FR_1PRVAMA", "FR_1PRVAME", "FR_1PRVAR7", "FR_1PRVAYE", "FR_1PABAMA", "FR_1PABAME", "FR_1PABAR7", "FR_1PABAYE"
                _ProcesaVitrinas.Vitrina3b(aTabla, lTabla)
            Case Else

        End Select
        Return True
    End Function


    ''' <summary>
    ''' Scene-loop counterpart that reads the given object id instead of -2.
    ''' </summary>
    Public Function ProcesaVitrinaSegunTipoAG(ByVal lCallParamsBlock As Long, ByVal auxd As Long, ByVal lObjectId As Long) As Boolean
        Dim lSceneObjectsNb As Long

        Call Inicializa(lObjectId)

        If codObjetoBloque = "VITRINAG" Then
            ' lTabla is text: VB converts it to a number, subtracts 30 and stores the result back
            ' as text, so "600" becomes "570", while non-numeric text throws InvalidCastException.
            ' The reduction happens before construction, so both the new instance and the call
            ' below get the narrowed width.
            lTabla = lTabla - 30
        End If

        lSceneObjectsNb = GoScene.ObjectGetChildrenNb(GlSessionId, lObjectId, 0)

        If _ProcesaVitrinas Is Nothing Then
            _ProcesaVitrinas = New ProcesaVitrinas(GoCatalog, GoScene, GlSessionId, aTabla, lTabla)
        End If


        ' There is no Vitrina3b branch here, so FR_ frame codes found by the scene loop fall to
        ' Case Else and are not processed.
        Select Case codObjetoBloque
            Case "VITRINA", "VITRINAG"
                _ProcesaVitrinas.VitrinaAG(lSceneObjectsNb, auxd, lObjectId, codModelo, aTabla, lTabla)
            Case "VITRINA2"
                _ProcesaVitrinas.Vitrina2AG(lSceneObjectsNb, auxd, lObjectId, codModelo, aTabla, lTabla)
            Case "VITRINA3"
                _ProcesaVitrinas.Vitrina3AG(lSceneObjectsNb, auxd, lObjectId, codModelo, aTabla, lTabla)
            Case Else

        End Select
        Return True
    End Function

End Class
