' The plug-in and the SDK stand-in keep shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the plug-in as its host does: the scene is loaded into the SDK stand-in, and each event
''' gets a call-params block for its object. Every test runs in a new host folder.
''' </summary>
Public Class PluginTests
    Implements IDisposable

    ''' <summary>
    ''' Every door's reference designation; Note puts it before the price note, and tests that
    ''' expect no change compare against it alone.
    ''' </summary>
    Const Door As String = "Puerta vitrina"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder under the
    ''' temp path.
    ''' </summary>
    ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Saved so that Dispose can leave the temporary folder as the current directory before
    ''' deleting it.
    ''' </summary>
    ReadOnly _Previous As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' The instance members read the shared open scene, so this one instance serves every read.
    ''' </summary>
    ReadOnly _Scene As New KDSDK.Scene()

    Public Sub New()
        ' The plug-in's settings folder has to exist beforehand, as Program also creates it before
        ' running the plug-in.
        Directory.CreateDirectory(Path.Combine(_Folder, "Plugins", "lorravel"))
        ' CatalogsDir here is the folder that the expected Catalogo path in the settings tests
        ' starts with.
        File.WriteAllLines(Path.Combine(_Folder, "space.ini"), {"[InSitu]", "CatalogsDir=C:\Catalogos"})
        ' Relative paths such as Plugins/lorravel/lorravel.ini now resolve inside the temporary
        ' folder.
        Directory.SetCurrentDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(_Previous)
        Directory.Delete(_Folder, True)
    End Sub

    ''' <summary>
    ''' Loads a scene whose records are given with "|" between their fields.
    ''' </summary>
    Private Shared Sub Escena(ByVal ParamArray records() As String)
        ' Load splits on tabs and only then unescapes, so a field here cannot hold "|", but a
        ' literal \r\n in a field becomes CR LF.
        KDSDK.Scene.Load(New StringReader(String.Join(vbLf, records).Replace("|", vbTab)))
    End Sub

    ''' <summary>
    ''' Gives two records groups: the cabinet as a scene object (parent 0), and its door as object
    ''' id + 1, a child of the cabinet with type doorType, designation Door and price 10.
    ''' </summary>
    Private Shared Function Cabinet(ByVal id As Integer, ByVal catalog As String, ByVal block As String, ByVal model As String,
                                    ByVal width As String, ByVal height As String, ByVal doorType As String) As String()
        Return {$"object|{id}|0", $"info|{id}|kObjectInfoCatalogCode|{catalog}", $"info|{id}|INFO_TYPENAME|{block}",
                $"info|{id}|INFO_MODEL|{model}", $"info|{id}|INFO_WIDTH|{width}", $"info|{id}|INFO_HEIGHT|{height}",
                $"object|{id + 1}|{id}", $"info|{id + 1}|INFO_TYPENAME|{doorType}", $"info|{id + 1}|INFO_REFERENCEDESIGNATION|{Door}",
                $"info|{id + 1}|INFO_PRICE|10"}
    End Function

    ''' <summary>
    ''' A VITRINA of catalogue 570 with model 7, whose door takes group and glass from keywords 5 and
    ''' 6: its key is _2_90_60.
    ''' </summary>
    Private Shared Function Vitrina() As String()
        ' Table 4 maps the key in column 1 to the increment 35 in column 3; keywords 5 and 6
        ' become scene keywords.
        Return Cabinet(1, "570", "VITRINA", "7", "60", "90", "FR_1PRVN").Concat({
               "keyword|@Rubrique.GénériqueChoixNom(,5)|Grupo 2", "keyword|@Rubrique.GénériqueChoixNom(,6)|Mate",
               "table|4|_2_90_60|Grupo 2 90x60|35"}).ToArray()
    End Function

    ''' <summary>
    ''' Session 0 works because the id is never -2, so Resolve never looks up a session.
    ''' </summary>
    Private Function Info(ByVal id As Integer, ByVal field As Integer) As String
        Return _Scene.ObjectGetInfo(0, id, field)
    End Function

    Private Shared Function Note(ByVal group As String, ByVal glass As String, ByVal increment As String) As String
        ' CR LF separates the door's own designation from the note line that the test expects.
        Return Door & vbCrLf & $"#Incremento por cristal {group} ({glass}) de {increment} puntos.#"
    End Function

    Private Shared Function SceneText() As String
        Dim writer As New StringWriter()
        ' Save flushes the writer, so the returned text is the whole scene and before/after
        ' comparisons catch any change.
        KDSDK.Scene.Save(writer)
        Return writer.ToString()
    End Function

    <Fact>
    Public Sub PartPlaced_RepricesDoorFromKeywordsOnceAndWritesDefaultSettings()
        Escena(Vitrina())

        Assert.True(New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(1)))
        ' A second placement must neither add the increment again nor add a second note.
        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(1))

        Assert.Equal("35", Info(2, KDSDK.ObjectInfo.INFO_PRICE))
        Assert.Equal("35", Info(2, KDSDK.ObjectInfo.INFO_BASEPRICE))
        Assert.Equal(Note("Grupo 2", "Mate", "35"), Info(2, KDSDK.ObjectInfo.INFO_REFERENCEDESIGNATION))
        ' The password is expected as Base64 applied twice to the UTF-8 text.
        Dim twice = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(
                    Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("CATALOG_PASSWORD"))))
        Assert.Equal({"[Configuracion]", "Catalogo=C:\Catalogos\brivevel18.cat", "CatalogoCodigo=570", "CatalogoPassword=" & twice},
                     File.ReadAllLines(Path.Combine("Plugins", "lorravel", "lorravel.ini")))
    End Sub

    <Fact>
    Public Sub PartFinished_Vitrina2UsesDoorFieldsHalfWidthAndTwicePrice()
        ' Fields 85 and 86 on the door supply group and glass instead of keywords. Width 120
        ' halved is 60, giving key _1_90_60, and twice its 40 is the expected 80.
        Escena(Cabinet(1, "570", "VITRINA2", "4", "120", "90", "FR_2PBVN").Concat({
               "info|2|85|Grupo 1", "info|2|86|Claro", "table|4|_1_90_60|Grupo 1 90x60|40"}).ToArray())

        Call New Plugin().OnObjectFinishesAfter(KDSDK.Appli.CallParamsFor(1))

        Assert.Equal("80", Info(2, KDSDK.ObjectInfo.INFO_PRICE))
        Assert.Equal(Note("Grupo 1", "Claro", "40"), Info(2, KDSDK.ObjectInfo.INFO_REFERENCEDESIGNATION))
    End Sub

    <Fact>
    Public Sub SceneFinished_RepricesVitrinaGWithWidthLess30AndSkipsOtherCatalogue()
        ' With the width 120 reduced by 30 to 90, the key is _3_90_90. Object 3 has catalogue 571,
        ' so its door 4 keeps price 10.
        Escena(Cabinet(1, "570", "VITRINAG", "X", "120", "90", "FR_1PRVN").Concat(
               Cabinet(3, "571", "VITRINA", "X", "90", "90", "FR_1PRVN")).Concat({
               "keyword|@Rubrique.GénériqueChoixNom(,4)|Grupo 3", "keyword|@Rubrique.GénériqueChoixNom(,5)|Bronce",
               "table|4|_3_90_90|Grupo 3 90x90|50"}).ToArray())

        Call New Plugin().OnSceneGenericFinishesAfter(KDSDK.Appli.CallParamsFor())

        Assert.Equal("50", Info(2, KDSDK.ObjectInfo.INFO_PRICE))
        Assert.Equal(Note("Grupo 3", "Bronce", "50"), Info(2, KDSDK.ObjectInfo.INFO_REFERENCEDESIGNATION))
        Assert.Equal("10", Info(4, KDSDK.ObjectInfo.INFO_PRICE))
        Assert.Equal(Door, Info(4, KDSDK.ObjectInfo.INFO_REFERENCEDESIGNATION))
    End Sub

    <Fact>
    Public Sub PartPlaced_OtherCatalogueCodeInSettingsLeavesCabinetAlone()
        ' Code 571 in the settings differs from the cabinet's 570.
        File.WriteAllLines(Path.Combine("Plugins", "lorravel", "lorravel.ini"),
                           {"[Configuracion]", "Catalogo=C:\Catalogos\otro.cat", "CatalogoCodigo=571"})
        Escena(Vitrina())
        Dim before = SceneText()

        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(1))

        ' Comparing the whole saved text catches any write to the scene at all.
        Assert.Equal(before, SceneText())
    End Sub

    <Fact>
    Public Sub PartPlaced_SettingsWithoutCatalogueGetDefaultsAndKeepTheRest()
        Dim ini = Path.Combine("Plugins", "lorravel", "lorravel.ini")
        ' Catalogo is missing, so IniFile.Write places it after the section's last line and before
        ' [Otro], and it overwrites CatalogoCodigo in place.
        File.WriteAllLines(ini, {"[Configuracion]", "CatalogoCodigo=571", "[Otro]", "Clave=1"})
        Escena(Vitrina())

        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(1))

        Assert.Equal("35", Info(2, KDSDK.ObjectInfo.INFO_PRICE))
        Dim lines = File.ReadAllLines(ini)
        Assert.Equal({"[Configuracion]", "CatalogoCodigo=570", "Catalogo=C:\Catalogos\brivevel18.cat"}, lines.Take(3))
        ' Skip(4) passes over the fourth line, the password line, whose value this test does not
        ' check.
        Assert.Equal({"[Otro]", "Clave=1"}, lines.Skip(4))
    End Sub

    <Fact>
    Public Sub BlockWithoutSession_ChangesNothing()
        Escena(Vitrina())
        Dim before = SceneText()

        ' Block 0 was never handed out, so StartSessionFromCallParams returns 0 for all three
        ' events.
        Call New Plugin().OnObjectPlaceAfter(0)
        Call New Plugin().OnObjectFinishesAfter(0)
        Call New Plugin().OnSceneGenericFinishesAfter(0)

        Assert.Equal(before, SceneText())
        ' No session also means that no settings file is written.
        Assert.False(File.Exists(Path.Combine("Plugins", "lorravel", "lorravel.ini")))
    End Sub

    <Fact>
    Public Sub PartPlaced_Vitrina3HalvesHeightAndFrDoorIsRepricedItself()
        ' For VITRINA3 the key _4_45_60 takes height 90 halved. The FR door 3 stands alone and
        ' gets key _2_90_45 from field 85 and its width of 45.
        Escena(Cabinet(1, "570", "VITRINA3", "X", "60", "90", "FR_1PRVN").Concat({
               "object|3|0", "info|3|kObjectInfoCatalogCode|570", "info|3|INFO_TYPENAME|FR_1PRVAMA",
               "info|3|INFO_WIDTH|45", "info|3|INFO_HEIGHT|90", $"info|3|INFO_REFERENCEDESIGNATION|{Door}",
               "info|3|85|Grupo 2", "info|3|86|MA",
               "object|4|0", "info|4|kObjectInfoCatalogCode|570", "info|4|INFO_TYPENAME|FR_1PRVAMA",
               "info|4|INFO_WIDTH|50", "info|4|INFO_HEIGHT|90", "info|4|85|Grupo 2", "info|4|INFO_PRICE|10",
               "keyword|@Rubrique.GénériqueChoixNom(,4)|Grupo 4", "keyword|@Rubrique.GénériqueChoixNom(,5)|Gris",
               "table|4|_4_45_60|Grupo 4 45x60|20", "table|4|_2_90_45|Grupo 2 90x45|25"}).ToArray())

        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(1))
        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(3))
        ' Its key _2_90_50 is not in table 4, so it keeps its price.
        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(4))

        Assert.Equal("20", Info(2, KDSDK.ObjectInfo.INFO_PRICE))
        ' Object 3 has no price record, so the check is on the base price that the plug-in sets.
        Assert.Equal("25", Info(3, KDSDK.ObjectInfo.INFO_BASEPRICE))
        Assert.Equal(Note("Grupo 2", "MA", "25"), Info(3, KDSDK.ObjectInfo.INFO_REFERENCEDESIGNATION))
        Assert.Equal("10", Info(4, KDSDK.ObjectInfo.INFO_PRICE))
    End Sub

    <Fact>
    Public Sub PartPlaced_CristalFusinStripsNoteAndKeepsPrice()
        ' The escaped note loads back as CR LF. The later glass keyword record replaces "Mate",
        ' because Load assigns keywords by name.
        Escena(Vitrina().Concat({
               "info|2|INFO_REFERENCEDESIGNATION|" & Note("Grupo 2", "Mate", "35").Replace(vbCrLf, "\r\n"),
               "keyword|@Rubrique.GénériqueChoixNom(,5)|Cristal Fusin"}).ToArray())

        Call New Plugin().OnObjectPlaceAfter(KDSDK.Appli.CallParamsFor(1))

        Assert.Equal(Door, Info(2, KDSDK.ObjectInfo.INFO_REFERENCEDESIGNATION))
        ' The price of 10 from Cabinet stays as it was.
        Assert.Equal("10", Info(2, KDSDK.ObjectInfo.INFO_PRICE))
    End Sub
End Class
