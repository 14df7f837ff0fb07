' Sets the price, base price and designation of scene objects from an increment stored in a
' catalog table. Each pass reads a group name and a second text, either from scene keywords or
' from the object's own info, and builds a line code from the group number and the aTabla and
' lTabla values. It then finds that line in the catalog and writes its increment to both prices,
' adding a note to the designation. Vitrina, Vitrina2 and Vitrina3 run the AG methods over the
' listed children of object -2, while Vitrina3b reprices -2 itself. FormateaDescripcion strips the
' old note first, so notes replace rather than stack.
Imports KDSDK

''' <summary>
''' Keeps no state between calls beyond what the constructor sets, so each method works only from
''' what the scene and catalog report at the time of the call.
''' </summary>
Public Class ProcesaVitrinas
    ''' <summary>
    ''' Both are plain Object fields, so every call on them is late-bound and resolved at run time:
    ''' a wrong member name or argument count fails only when that call runs.
    ''' </summary>
    Private _Catalog, _Scene As Object
    ''' <summary>
    ''' Passed as the first argument to every scene and catalog call the class makes.
    ''' </summary>
    Private _GlSessionId As Int64

    ''' <summary>
    ''' Every scene call goes through this property, while catalog calls use _Catalog directly.
    ''' </summary>
    Private ReadOnly Property GoScene() As Object
        Get
            Return _Scene
        End Get
    End Property

    Private ReadOnly Property GlSessionId() As Int64
        Get
            Return _GlSessionId
        End Get
    End Property

    ''' <summary>
    ''' Every method uses the catalog, scene and session id without checking them. They must
    ''' therefore refer to a live session, and a Nothing object raises at its first call.
    ''' </summary>
    Public Sub New(ByVal catalog As Object, ByVal scene As Object, ByVal sessionId As Int64, _
                   ByVal at As String, ByVal lt As String)
        _Catalog = catalog
        _Scene = scene

        _GlSessionId = sessionId
    End Sub

    ''' <summary>
    ''' Each listed child of -2 is priced from the code built with aTabla and lTabla exactly as
    ''' given.
    ''' </summary>
    Public Sub Vitrina(ByVal nHijos As Int64, ByVal auxd As Int64, ByVal codModelo As String, ByVal aTabla As Int64, ByVal lTabla As Int64)
        VitrinaAG(nHijos, auxd, -2, codModelo, aTabla, lTabla)
    End Sub

    ''' <summary>
    ''' Vitrina2AG halves lTabla when it builds the code and doubles the increment in the price.
    ''' </summary>
    Public Sub Vitrina2(ByVal nHijos As Int64, ByVal auxd As Int64, ByVal codModelo As String, ByVal aTabla As Int64, ByVal lTabla As Int64)
        Vitrina2AG(nHijos, auxd, -2, codModelo, aTabla, lTabla)
    End Sub

    ''' <summary>
    ''' Vitrina3AG halves aTabla when it builds the code and also reprices a second list of type
    ''' names.
    ''' </summary>
    Public Sub Vitrina3(ByVal nHijos As Int64, ByVal auxd As Int64, ByVal codModelo As String, ByVal aTabla As Int64, ByVal lTabla As Int64)
        Vitrina3AG(nHijos, auxd, -2, codModelo, aTabla, lTabla)
    End Sub

    ''' <summary>
    ''' Reprices object -2 itself rather than its children.
    ''' </summary>
    Public Sub Vitrina3b(ByVal aTabla As Int64, ByVal lTabla As Int64)
        ' lCristalChoice stays 0, so the price written is the table increment alone.
        Dim lCristalChoice, lNPuntos As Double
        Dim lDescripcion, gCristales, descGrupoGL, codGrupoGL, lIncremento As String
        Dim nuevaTabla As Int64

        lCristalChoice = 0
        gCristales = String.Empty
        descGrupoGL = String.Empty

        ' Stripping the old note here means a new note replaces it, and the Cristal Fusin case
        ' writes the bare text back.
        lDescripcion = GoScene.ObjectGetInfo(GlSessionId, -2, ObjectInfo.INFO_REFERENCEDESIGNATION)
        lDescripcion = FormateaDescripcion(lDescripcion)
        ' Unlike the AG methods, this reads info 85 and 86 of -2 whatever the model, with no auxd
        ' or codModelo choice.
        descGrupoGL = GoScene.ObjectGetInfo(GlSessionId, -2, 85)
        gCristales = GoScene.ObjectGetInfo(GlSessionId, -2, 86)

        ' Example: "Grupo 3" with aTabla 60 and lTabla 120 gives the code "_3_60_120".
        Select Case descGrupoGL
            Case "Grupo 1"
                codGrupoGL = "_1_" & aTabla & "_" & lTabla
            Case "Grupo 2"
                codGrupoGL = "_2_" & aTabla & "_" & lTabla
            Case "Grupo 3"
                codGrupoGL = "_3_" & aTabla & "_" & lTabla
            Case "Grupo 4"
                codGrupoGL = "_4_" & aTabla & "_" & lTabla
            Case "Cristal Fusin"
                codGrupoGL = "0"
                ' Only the stripped designation is written back, which drops any earlier note.
                ' Price and base price are left as they were.
                GoScene.ObjectSetInfo(GlSessionId, -2, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
            Case Else
                ' Any other text, including an empty one, gives "_0_". That code still goes to the
                ' lookup and is priced only if the table has such a line.
                codGrupoGL = "_0_"
        End Select

        If codGrupoGL <> "0" Then
            ' The code is the only argument that varies; the others are fixed and match those in
            ' every AG method, so all four methods look in the same table.
            nuevaTabla = _Catalog.TableGetLineRankFromName(GlSessionId, 4, 0, 1, codGrupoGL, False)
            ' Only a positive rank counts as a match, as in the AG methods. When there is no
            ' match, the object is left untouched.
            If nuevaTabla > 0 Then
                lIncremento = _Catalog.TableGetLineInfo(GlSessionId, 4, 0, nuevaTabla, 3)

                ' CLng raises InvalidCastException when the increment text is not a number;
                ' nothing has been written to -2 by then.
                lNPuntos = lCristalChoice + CLng(lIncremento)

                ' Example: group "Grupo 1", second text "X" and increment "15" add the line
                ' "#Incremento por cristal Grupo 1 (X) de 15 puntos.#" after a CR LF.
                lDescripcion = lDescripcion & vbCrLf & _
                          "#Incremento por cristal " & descGrupoGL & " (" & gCristales & ") de " & lIncremento & " puntos.#"

                ' Price and base price always receive the same value.
                GoScene.ObjectSetInfo(GlSessionId, -2, CStr(lNPuntos), ObjectInfo.INFO_PRICE)
                GoScene.ObjectSetInfo(GlSessionId, -2, CStr(lNPuntos), ObjectInfo.INFO_BASEPRICE)
                GoScene.ObjectSetInfo(GlSessionId, -2, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Walks children 1 to nHijos of lObjectId and reprices each child whose type name is listed.
    ''' Children of other types, and listed children whose code finds no table line, keep their
    ''' price and designation.
    ''' </summary>
    Public Sub VitrinaAG(ByVal nHijos As Int64, ByVal auxd As Int64, ByVal lObjectId As Int64, ByVal codModelo As String, ByVal aTabla As Int64, ByVal lTabla As Int64)
        Dim ltypename As String
        Dim lchildId As Int64
        Dim lCristalChoice As Double
        Dim lDescripcion, lIncremento As String
        Dim gCristales, descGrupoGL, codGrupoGL As String
        Dim nuevaTabla As Int64

        ' These are set once before the loop, not per child. When auxd is neither 1 nor 2, nothing
        ' is read, so a child reuses the previous listed child's values, or the empty strings that
        ' lead to "_0_".
        gCristales = String.Empty
        descGrupoGL = String.Empty

        ' When nHijos is 0 or negative, the loop body never runs and nothing changes.
        For i = 1 To nHijos
            ' Child positions are counted from 1 up to nHijos.
            lchildId = GoScene.ObjectGetChildId(Me.GlSessionId, lObjectId, i, 0)
            ltypename = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_TYPENAME)

            Select Case ltypename
                Case "FR_1PBVN", "FR_1PBVCH", "FR_1PHVN", "FR_1PHVCH", "FR_1PRVN", "FR_1PRVCH", "FR_1GVN", "FR_1GVN", _
                     "FR_1CVCH", "FR_1PABVN", "FR_1PABVCH", "FR_1PRRVN", "FR_1PEVCH", "FR_1PARVN", "FR_PP2VN", "FR_PP2VAN", _
                     "FR_1PRVA", "FR_1PHVA", "FR_1PRVVERT", "FR_1PAVA", "FR_1PARVGL", "FR_1PBVGL"
                    ' Reset for each child; because it is 0, the price is the increment alone.
                    lCristalChoice = 0
                    lDescripcion = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_REFERENCEDESIGNATION)
                    ' Stripped before any branch so that both the new note and the Cristal Fusin
                    ' write-back start from text with no note.
                    lDescripcion = FormateaDescripcion(lDescripcion)

                    ' auxd chooses the source of the group texts: with 1, most models read scene
                    ' keywords, and with 2, every model reads the child's own info.
                    Select Case auxd
                        Case 1
                            Select Case codModelo
                                ' The plain and GL forms of these models both read the keywords
                                ' ending (,5) and (,6).
                                Case "7", "13", "19", "20", "25", "26", "7GL", "13GL", "19GL", "20GL", "25GL", "26GL"
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,5)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,6)")
                                Case "4", "6", "10", "12", "16", "18", "22", "24", "28", "30", "35", "69", "119", "122", _
                                     "125", "127", "143", "157", "186", "188", "225", "227", "237", "238", "239", "240", _
                                     "244", "245", "246"
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,3)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,4)")
                                ' These models read the child's info 86 and 87, while their GL
                                ' forms below read 85 and 86.
                                Case "MA", "ME", "R7", "YE"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                                Case "MAGL", "MEGL", "R7GL", "YEGL"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 85)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                ' Any other code falls here, including "32", which only the auxd 2
                                ' list names. These read the keywords ending (,4) and (,5).
                                Case Else
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,4)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,5)")
                            End Select

                        Case 2
                            Select Case codModelo
                                Case "7", "13", "19", "20", "25", "26", "7GL", "13GL", "19GL", "20GL", "25GL", "26GL"
                                    ' With auxd 2, MAGL to YEGL share the 85 and 86 case below,
                                    ' while MA to YE fall to Case Else and read 86 and 87.
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 88)
                                Case "4", "6", "10", "12", "16", "18", "22", "24", "28", "30", "32", "35", "69", "119", _
                                     "122", "125", "127", "143", "157", "186", "188", "225", "227", "237", "238", _
                                     "239", "240", "244", "245", "246", "MAGL", "MEGL", "R7GL", "YEGL"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 85)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                Case Else
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                            End Select

                    End Select

                    ' Example: "Grupo 2" with aTabla 60 and lTabla 120 gives "_2_60_120". The
                    ' number after the first underscore comes only from the group text.
                    Select Case descGrupoGL
                        Case "Grupo 1"
                            codGrupoGL = "_1_" & aTabla & "_" & lTabla
                        Case "Grupo 2"
                            codGrupoGL = "_2_" & aTabla & "_" & lTabla
                        Case "Grupo 3"
                            codGrupoGL = "_3_" & aTabla & "_" & lTabla
                        Case "Grupo 4"
                            codGrupoGL = "_4_" & aTabla & "_" & lTabla
                        Case "Cristal Fusin"
                            codGrupoGL = "0"
                            ' Only the stripped designation is written, so this child loses its
                            ' old note and keeps its current price.
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        Case Else
                            codGrupoGL = "_0_"
                    End Select

                    If codGrupoGL <> "0" Then
                        nuevaTabla = _Catalog.TableGetLineRankFromName(GlSessionId, 4, 0, 1, codGrupoGL, False)
                        ' A rank of 0 or less skips the child, and its designation is not written,
                        ' so any earlier note stays in place.
                        If nuevaTabla > 0 Then
                            ' The increment comes back as text. It is used unchanged in the note
                            ' and converted by CLng for the price.
                            lIncremento = _Catalog.TableGetLineInfo(GlSessionId, 4, 0, nuevaTabla, 3)

                            ' Example: increment "15" gives 0 + 15 = 15, and CStr writes "15" to
                            ' both price fields.
                            Dim lNpuntos = lCristalChoice + CLng(lIncremento)

                            ' The note follows a CR LF, and FormateaDescripcion looks for that CR LF
                            ' and "#" to cut the note off again.
                            lDescripcion = lDescripcion & vbCrLf & _
                                      "#Incremento por cristal " & descGrupoGL & " (" & gCristales & ") de " & lIncremento & " puntos.#"

                            ' If CLng above has raised, children handled earlier in this loop keep
                            ' their new values and later ones are not reached.
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_PRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_BASEPRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        End If
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Same walk as VitrinaAG over a different list of type names. The code uses half of lTabla,
    ''' and the price is twice the increment.
    ''' </summary>
    Public Sub Vitrina2AG(ByVal nHijos As Int64, ByVal auxd As Int64, ByVal lObjectId As Int64, ByVal codModelo As String, ByVal aTabla As Int64, ByVal lTabla As Int64)
        Dim ltypename As String
        Dim lchildId As Int64
        Dim lCristalChoice As Double
        Dim lDescripcion, lIncremento As String
        Dim descGrupoGL, gCristales, codGrupoGL As String
        Dim nuevaTabla, mitadTabla As Int64

        gCristales = String.Empty
        ' Set once before the loop, as in VitrinaAG. An auxd other than 1 or 2 carries the
        ' previous child's texts forward.
        descGrupoGL = String.Empty

        For j = 1 To nHijos
            lchildId = GoScene.ObjectGetChildId(Me.GlSessionId, lObjectId, j, 0)
            ltypename = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_TYPENAME)

            Select Case ltypename
                Case "FR_2PBVN", "FR_2PBVCH", "FR_2PHVN", "FR_2PHVCH", "FR_2PARVN", "FR_2PARVCH", "FR_2PHVA", "FR_2PAVA", _
                     "FR_2PCVHN", "FR_2PCVAHN", "FR_2PCVBN", "FR_2PCVABN", "FR_2PCVAAN", "FR_2PARVGL", "FR_2PBVGL"
                    ' Reset per child, so each price depends only on this child's increment.
                    lCristalChoice = 0

                    lDescripcion = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_REFERENCEDESIGNATION)
                    lDescripcion = FormateaDescripcion(lDescripcion)

                    ' The auxd and codModelo choice is the same as in VitrinaAG.
                    Select Case auxd
                        Case 1
                            Select Case codModelo
                                Case "7", "13", "19", "20", "25", "26", "7GL", "13GL", "19GL", "20GL", "25GL", "26GL"
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,5)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,6)")
                                Case "4", "6", "10", "12", "16", "18", "22", "24", "28", "30", "35", "69", "119", "122", _
                                     "125", "127", "143", "157", "186", "188", "225", "227", "237", "238", "239", "240", _
                                     "244", "245", "246"
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,3)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,4)")
                                Case "MA", "ME", "R7", "YE"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                                Case "MAGL", "MEGL", "R7GL", "YEGL"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 85)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                Case Else
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,4)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,5)")
                            End Select

                        Case 2
                            Select Case codModelo
                                Case "7", "13", "19", "20", "25", "26", "7GL", "13GL", "19GL", "20GL", "25GL", "26GL"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 88)
                                Case "4", "6", "10", "12", "16", "18", "22", "24", "28", "30", "32", "35", "69", "119", _
                                     "122", "125", "127", "143", "157", "186", "188", "225", "227", "237", "238", _
                                     "239", "240", "244", "245", "246", "MAGL", "MEGL", "R7GL", "YEGL"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 85)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                Case Else
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                            End Select

                    End Select

                    Select Case descGrupoGL
                        Case "Grupo 1"
                            ' lTabla / 2 is a Double, and storing it in Int64 rounds half to even.
                            ' So 120 gives 60, 125 gives 62 and 135 gives 68.
                            mitadTabla = lTabla / 2
                            ' Example: "Grupo 1" with aTabla 60 and lTabla 120 gives "_1_60_60".
                            codGrupoGL = "_1_" & aTabla & "_" & mitadTabla
                        Case "Grupo 2"
                            mitadTabla = lTabla / 2
                            codGrupoGL = "_2_" & aTabla & "_" & mitadTabla
                        Case "Grupo 3"
                            mitadTabla = lTabla / 2
                            codGrupoGL = "_3_" & aTabla & "_" & mitadTabla
                        Case "Grupo 4"
                            mitadTabla = lTabla / 2
                            codGrupoGL = "_4_" & aTabla & "_" & mitadTabla
                        Case "Cristal Fusin"
                            codGrupoGL = "0"
                            ' Writes back the stripped text only, so the prices stay as they were.
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        Case Else
                            codGrupoGL = "_0_"
                    End Select

                    If codGrupoGL <> "0" Then
                        nuevaTabla = _Catalog.TableGetLineRankFromName(GlSessionId, 4, 0, 1, codGrupoGL, False)
                        If nuevaTabla > 0 Then
                            lIncremento = _Catalog.TableGetLineInfo(GlSessionId, 4, 0, nuevaTabla, 3)

                            ' Example: increment "15" gives 2 * (0 + 15) = 30. The note below
                            ' still reports the increment of 15.
                            Dim lNpuntos = 2 * (lCristalChoice + CLng(lIncremento))

                            lDescripcion = lDescripcion & vbCrLf & "#Incremento por cristal " & descGrupoGL & " (" & gCristales & ") de " & lIncremento & " puntos.#"

                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_PRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_BASEPRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        End If

                    End If
            End Select
        Next j
    End Sub

    ''' <summary>
    ''' Like VitrinaAG, but the code halves aTabla instead of lTabla. A second list of type names
    ''' always reads info 85 and 86, whatever auxd and codModelo are.
    ''' </summary>
    Public Sub Vitrina3AG(ByVal nHijos As Int64, ByVal auxd As Int64, ByVal lObjectId As Int64, ByVal codModelo As String, ByVal aTabla As Int64, ByVal lTabla As Int64)
        Dim ltypename As String
        Dim lchildId As Int64
        Dim lCristalChoice As Double
        Dim lDescripcion, lIncremento As String
        Dim gCristales, descGrupoGL, codGrupoGL As String
        Dim nuevaTabla, mitadTabla As Int64

        gCristales = String.Empty
        descGrupoGL = String.Empty

        For j = 1 To nHijos
            lchildId = GoScene.ObjectGetChildId(Me.GlSessionId, lObjectId, j, 0)
            ltypename = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_TYPENAME)

            Select Case ltypename
                Case "FR_1PBVN", "FR_1PBVCH", "FR_1PHVN", "FR_1PHVCH", "FR_1PRVN", "FR_1PRVCH", "FR_1GVN", "FR_1GVN", _
                     "FR_1CVCH", "FR_1PABVN", "FR_1PABVCH", "FR_1PRRVN", "FR_1PEVCH", "FR_1PARVN", "FR_PP1VN", "FR_PP1VAN", _
                     "FR_1PRVA", "FR_1PHVA", "FR_1PRVVERT", "FR_1PAVA"
                    ' Reset per child, so the price is the increment alone.
                    lCristalChoice = 0

                    lDescripcion = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_REFERENCEDESIGNATION)
                    lDescripcion = FormateaDescripcion(lDescripcion)

                    Select Case auxd
                        Case 1
                            Select Case codModelo
                                Case "7", "13", "19", "20", "25", "26", "7GL", "13GL", "19GL", "20GL", "25GL", "26GL"
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,5)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,6)")
                                Case "4", "6", "10", "12", "16", "18", "22", "24", "28", "30", "35", "69", "119", "122", _
                                     "125", "127", "143", "157", "186", "188", "225", "227", "237", "238", "239", "240", _
                                     "244", "245", "246"
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,3)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,4)")
                                ' This method has no case for MAGL to YEGL, so with auxd 1 they
                                ' fall to Case Else and read the keywords ending (,4) and (,5).
                                Case "MA", "ME", "R7", "YE"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                                Case Else
                                    descGrupoGL = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,4)")
                                    gCristales = GoScene.SceneGetKeywordInfo(GlSessionId, "@Rubrique.GénériqueChoixNom(,5)")
                            End Select

                        Case 2
                            Select Case codModelo
                                Case "7", "13", "19", "20", "25", "26", "7GL", "13GL", "19GL", "20GL", "25GL", "26GL"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 88)
                                ' This list has neither "32" nor the GL model codes, so with auxd
                                ' 2 those codes fall to Case Else and read 86 and 87.
                                Case "4", "6", "10", "12", "16", "18", "22", "24", "28", "30", "35", "69", "119", _
                                     "122", "125", "127", "143", "157", "186", "188", "225", "227", "237", "238", _
                                     "239", "240", "244", "245", "246"
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 85)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                Case Else
                                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)
                                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 87)
                            End Select

                    End Select

                    Select Case descGrupoGL
                        Case "Grupo 1"
                            ' aTabla / 2 rounds half to even when stored in Int64. For example,
                            ' aTabla 90 with lTabla 120 gives "_1_45_120", and aTabla 95 gives
                            ' 47.5, stored as 48.
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_1_" & mitadTabla & "_" & lTabla
                        Case "Grupo 2"
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_2_" & mitadTabla & "_" & lTabla
                        Case "Grupo 3"
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_3_" & mitadTabla & "_" & lTabla
                        Case "Grupo 4"
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_4_" & mitadTabla & "_" & lTabla
                        Case "Cristal Fusin"
                            codGrupoGL = "0"
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        Case Else
                            codGrupoGL = "_0_"
                    End Select

                    If codGrupoGL <> "0" Then
                        nuevaTabla = _Catalog.TableGetLineRankFromName(GlSessionId, 4, 0, 1, codGrupoGL, False)
                        If nuevaTabla > 0 Then
                            lIncremento = _Catalog.TableGetLineInfo(GlSessionId, 4, 0, nuevaTabla, 3)

                            Dim lNpuntos = lCristalChoice + CLng(lIncremento)

                            lDescripcion = lDescripcion & vbCrLf & _
                                      "#Incremento por cristal " & descGrupoGL & " (" & gCristales & ") de " & lIncremento & " puntos.#"

                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_PRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_BASEPRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        End If
                    End If

                ' These types skip the auxd and codModelo choice and always read the child's info
                ' 85 and 86.
                Case "FR_1PRVAMA", "FR_1PRVAME", "FR_1PRVAR7", "FR_1PRVAYE", "FR_1PABAMA", "FR_1PABAME", "FR_1PABAR7", "FR_1PABAYE"
                    lCristalChoice = 0
                    lDescripcion = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, ObjectInfo.INFO_REFERENCEDESIGNATION)
                    ' Stripped first, as in the other branch, so a new note replaces the old one.
                    lDescripcion = FormateaDescripcion(lDescripcion)

                    descGrupoGL = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 85)
                    gCristales = GoScene.ObjectGetInfo(Me.GlSessionId, lchildId, 86)

                    Select Case descGrupoGL
                        Case "Grupo 1"
                            ' The code is built the same way as in the first branch, with aTabla
                            ' halved and lTabla kept whole.
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_1_" & mitadTabla & "_" & lTabla
                        Case "Grupo 2"
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_2_" & mitadTabla & "_" & lTabla
                        Case "Grupo 3"
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_3_" & mitadTabla & "_" & lTabla
                        Case "Grupo 4"
                            mitadTabla = aTabla / 2
                            codGrupoGL = "_4_" & mitadTabla & "_" & lTabla
                        Case "Cristal Fusin"
                            codGrupoGL = "0"
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        Case Else
                            codGrupoGL = "_0_"
                    End Select

                    If codGrupoGL <> "0" Then
                        ' The lookup uses the same table and fixed arguments as the other methods.
                        nuevaTabla = _Catalog.TableGetLineRankFromName(GlSessionId, 4, 0, 1, codGrupoGL, False)
                        If nuevaTabla > 0 Then
                            lIncremento = _Catalog.TableGetLineInfo(GlSessionId, 4, 0, nuevaTabla, 3)

                            ' Example: increment "20" gives a price of 20, not doubled as in
                            ' Vitrina2AG.
                            Dim lNpuntos = lCristalChoice + CLng(lIncremento)

                            lDescripcion = lDescripcion & vbCrLf & _
                                      "#Incremento por cristal " & descGrupoGL & " (" & gCristales & ") de " & lIncremento & " puntos.#"

                            ' Price, base price and designation are written in the same order as
                            ' in every other branch.
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_PRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, CStr(lNpuntos), ObjectInfo.INFO_BASEPRICE)
                            GoScene.ObjectSetInfo(GlSessionId, lchildId, lDescripcion, ObjectInfo.INFO_REFERENCEDESIGNATION)
                        End If
                    End If
            End Select
        Next j
    End Sub

    ''' <summary>
    ''' Returns the designation with any appended note removed. It cuts at the first CR LF that is
    ''' followed by "#", which is how the note is added. Text without a note is returned unchanged,
    ''' even where it holds a "#" of its own.
    ''' </summary>
    Private Function FormateaDescripcion(ByVal desc As String) As String
        Dim pos As Integer
        ' InStr counts from 1 and returns 0 when the pair is absent; empty or Nothing text also
        ' gives 0 and is returned as is.
        pos = InStr(1, desc, vbCrLf & "#")
        If pos > 0 Then
            ' For "Mueble" & vbCrLf & "#...#", the CR LF is at position 7, so Mid keeps 6
            ' characters: "Mueble".
            desc = Mid(desc, 1, pos - 1)
        End If
        ' Assigning to the function name sets the value returned.
        FormateaDescripcion = desc
    End Function
End Class
