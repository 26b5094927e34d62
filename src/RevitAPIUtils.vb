' Helpers that read linked CAD drawings and MEP content from a Revit document, and that create or
' edit a few elements. The CAD readers share one lookup: they collect ImportInstance elements and
' resolve each one's CADLinkType. They turn its external path into a visible path and compare the
' file name case-insensitively, and the first match is the drawing whose geometry they walk two
' levels deep (instance, then symbol geometry). Names from GetCadFileNames can be passed back to
' GetCadBlockNames, GetCadBlocksByName and GetCadLines, and GetCadInfo calls GetCadLayerNames for
' each drawing, which recurses through ProcessAllCadGeometry. DrawPipe, ConnectTwoPipesWithElbow,
' DrawModelLine and SetElementComments change the document, so they need an open transaction.
Imports Autodesk.Revit.DB
Imports System.Windows.Forms

Public Module RevitAPIUtils

    ''' <summary>
    ''' 獲取圖紙中的所有CAD名稱
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <returns>CAD檔名陣列</returns>
    Public Function GetCadFileNames(doc As Document) As String()
        ' No de-duplication is done, so two link types whose paths end in the same file name from
        ' different folders give that name twice, in collector order.
        Dim cadFileNames As New List(Of String)

        With New FilteredElementCollector(doc) '新增FilteredElementCollector
            .OfClass(GetType(CADLinkType))
            ' Names come from link types rather than placed instances, so one type placed several
            ' times yields its name once.
            For Each linkType As CADLinkType In .Cast(Of CADLinkType)()
                ' VB's If operator short-circuits, so GetExternalFileReference is called only on
                ' types that report an external file reference.
                Dim modelPath = If(linkType.IsExternalFileReference(), linkType.GetExternalFileReference().GetPath(), Nothing)
                ' Types without an external file reference (imported drawings) are skipped.
                If modelPath Is Nothing Then Continue For

                ' 使用ModelPathUtils將路徑轉換為可顯示路徑並獲取檔名
                Dim displayPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath)
                ' Only the last path segment is kept, e.g. a visible path ending in
                ' "\dwg\floor1.dwg" gives "floor1.dwg"; a path ending in a separator gives an
                ' empty name, which the next line drops.
                Dim fileName = IO.Path.GetFileName(displayPath)
                If Not String.IsNullOrEmpty(fileName) Then cadFileNames.Add(fileName)
            Next
        End With

        ' An empty array, never Nothing, is returned when the document has no external CAD links.
        Return cadFileNames.ToArray()
    End Function

    ''' <summary>
    ''' 獲取CAD中指定檔案名的所有塊名
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <param name="cadFileName">CAD檔名</param>
    ''' <returns>塊名陣列</returns>
    Public Function GetCadBlockNames(doc As Document, cadFileName As String) As String()
        Dim blockNames As New List(Of String)

        ' 步驟1: 收集圖紙中的所有CAD連結實例
        Dim targetCadInstance As ImportInstance = Nothing
        ' Only the file-name part of the argument is compared, so a full path and a bare file name
        ' select the same drawing.
        Dim cadFileNameOnly = IO.Path.GetFileName(cadFileName)
        With New FilteredElementCollector(doc) '收集所有CAD連結實例
            .OfClass(GetType(ImportInstance))
            For Each cadImport As ImportInstance In .Cast(Of ImportInstance)()
                ' Import instances whose type is not a CADLinkType are skipped.
                Dim linkType = TryCast(doc.GetElement(cadImport.GetTypeId()), CADLinkType)
                If linkType Is Nothing Then Continue For

                Dim modelPath = If(linkType.IsExternalFileReference(), linkType.GetExternalFileReference().GetPath(), Nothing)
                If modelPath Is Nothing Then Continue For

                ' 使用ModelPathUtils將路徑轉換為可顯示路徑並獲取檔名
                Dim displayPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath)
                Dim fileName = IO.Path.GetFileName(displayPath)

                ' The loop stops at the first matching instance, so when one drawing is placed
                ' several times only the first instance in collector order is read.
                If String.Equals(fileName, cadFileNameOnly, StringComparison.OrdinalIgnoreCase) Then
                    targetCadInstance = cadImport
                    Exit For
                End If
            Next
        End With

        ' An unknown file name gives an empty array rather than an error.
        If targetCadInstance Is Nothing Then Return blockNames.ToArray()
        ' The top level of the drawing's geometry holds GeometryInstance objects; blocks are the
        ' GeometryInstance objects one level down in their symbol geometry, so blocks nested
        ' inside blocks are not reached.
        Dim geomElem = targetCadInstance.Geometry(New Options()) '步驟2: 從CAD實例中找出所有的Group，且這個Group是指定檔案名的
        If geomElem Is Nothing Then Return blockNames.ToArray()
        ' 使用HashSet來追蹤已處理的塊名，確保不重複
        Dim processedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each geomObj As GeometryObject In geomElem
            Dim instance = TryCast(geomObj, GeometryInstance)
            If instance Is Nothing Then Continue For

            Dim symbolGeom = instance.GetSymbolGeometry() ' 獲取實例的符號幾何
            If symbolGeom Is Nothing Then Continue For

            ' 解析符號幾何中的GeometryInstance，這些代表CAD中的塊
            For Each geometryObj As GeometryObject In symbolGeom
                Dim geoInstance = TryCast(geometryObj, GeometryInstance)
                If geoInstance Is Nothing Then Continue For

                ' 步驟3: 從Group收集到的每個幾何實例，透過實例的符號Id去找查Symbol的名稱
                Dim blockElement As Element = Nothing
                ' An invalid SymbolId means the nested instance has no element to name, so it is
                ' left with blockElement Nothing and skipped below.
                Dim symbolId = geoInstance.GetSymbolGeometryId()
                If symbolId.SymbolId <> ElementId.InvalidElementId Then
                    blockElement = doc.GetElement(symbolId.SymbolId)
                End If

                If blockElement Is Nothing OrElse String.IsNullOrEmpty(blockElement.Name) Then Continue For

                ' 處理塊名，去除CAD檔名前綴
                Dim processedName = blockElement.Name
                ' The prefix uses cadFileName exactly as passed, and StartsWith is case-sensitive,
                ' e.g. "floor1.dwg" turns "floor1.dwg.Chair" into "Chair" but leaves
                ' "FLOOR1.dwg.Chair" unchanged.
                Dim prefix = cadFileName & "."
                If processedName.StartsWith(prefix) Then
                    processedName = processedName.Substring(prefix.Length)
                End If

                ' 只有尚未處理過的塊名才加入結果
                If processedNames.Add(processedName) Then
                    blockNames.Add(processedName)
                End If
            Next
        Next

        Return blockNames.ToArray()
    End Function

    ''' <summary>
    ''' 根據塊名獲取塊
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <param name="cadFileName">CAD檔名</param>
    ''' <param name="cadBlockName">塊名</param>
    ''' <returns>塊列表</returns>
    Public Function GetCadBlocksByName(doc As Document, cadFileName As String, cadBlockName As String) As List(Of BlockInfo)
        Dim blockList As New List(Of BlockInfo)

        ' 步驟1: 收集圖紙中的所有CAD連結實例
        Dim targetCadInstance As ImportInstance = Nothing
        ' Same drawing lookup as GetCadBlockNames: first instance whose link file name matches,
        ' ignoring case.
        Dim cadFileNameOnly = IO.Path.GetFileName(cadFileName)
        With New FilteredElementCollector(doc) '收集所有CAD連結實例
            .OfClass(GetType(ImportInstance))
            For Each cadImport As ImportInstance In .Cast(Of ImportInstance)()
                Dim linkType = TryCast(doc.GetElement(cadImport.GetTypeId()), CADLinkType)
                If linkType Is Nothing Then Continue For

                Dim modelPath = If(linkType.IsExternalFileReference(), linkType.GetExternalFileReference().GetPath(), Nothing)
                If modelPath Is Nothing Then Continue For

                ' 使用ModelPathUtils將路徑轉換為可顯示路徑並獲取檔名
                Dim displayPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath)
                Dim fileName = IO.Path.GetFileName(displayPath)

                If String.Equals(fileName, cadFileNameOnly, StringComparison.OrdinalIgnoreCase) Then
                    targetCadInstance = cadImport
                    Exit For
                End If
            Next
        End With

        If targetCadInstance Is Nothing Then Return blockList
        Dim geomElem = targetCadInstance.Geometry(New Options()) '步驟2: 從CAD實例中找出所有的Block，且Block的名稱要等於cad block name
        If geomElem Is Nothing Then Return blockList
        For Each geomObj As GeometryObject In geomElem
            Dim instance = TryCast(geomObj, GeometryInstance)
            If instance Is Nothing Then Continue For

            Dim symbolGeom = instance.GetSymbolGeometry() ' 獲取實例的符號幾何
            If symbolGeom Is Nothing Then Continue For

            ' 解析符號幾何中的GeometryInstance，這些代表CAD中的塊
            For Each geometryObj In symbolGeom
                Dim geoInstance = TryCast(geometryObj, GeometryInstance)
                If geoInstance Is Nothing Then Continue For
                '步驟3: 查找Group中每個Block的名稱，如果名稱等於傳入的cad block name，將Block的名稱與轉換矩陣 (Transform) 封裝為BlockInfo，並存入blockList
                Dim symbolId = geoInstance.GetSymbolGeometryId()
                ' Unlike GetCadBlockNames, the symbol id is not checked against InvalidElementId
                ' first; a missing element is skipped by the next line.
                Dim blockElement = doc.GetElement(symbolId.SymbolId)
                If blockElement Is Nothing Then Continue For
                Dim blockName = blockElement.Name
                If String.IsNullOrEmpty(blockName) Then Continue For
                ' Replace removes the file-name prefix wherever it appears in the name, not just
                ' at the start.
                blockName = blockName.Replace(cadFileName & ".", "")
                ' The comparison is exact and case-sensitive, so cadBlockName must match the
                ' stripped name character for character.
                If blockName <> cadBlockName Then Continue For

                Dim info As New BlockInfo
                info.Name = blockName
                ' Only this nested instance's own Transform is read; the outer drawing instance's
                ' Transform is not multiplied in.
                Dim blockTransform = geoInstance.Transform
                Dim origin = blockTransform.Origin ' 獲取轉換矩陣的原點
                ' Normalizing removes any block scale, so a block scaled by 2 still gives a unit
                ' direction for the angle.
                Dim xDirection = blockTransform.BasisX.Normalize()   ' 獲取轉換矩陣的X軸方向 (實際上是一個單位向量)
                Dim initialXDirection = XYZ.BasisX ' 定義初始方向：單位的X軸 (1, 0, 0)
                ' AngleOnPlaneTo measures counter-clockwise about Z, from 0 to 2π, so a block
                ' whose X axis points to (0, -1, 0) gets 3π/2 and one pointing to (0, 1, 0) π/2.
                Dim angleToBasisX = initialXDirection.AngleOnPlaneTo(xDirection, XYZ.BasisZ)   ' 計算從初始方向 (BasisX) 到當前方向 (xDirection) 的夾角 (弧度)
                info.Rotation = angleToBasisX
                ' Z is dropped, e.g. an origin of (10, 5, 3) is stored as (10, 5, 0).
                info.Origin = New XYZ(origin.X, origin.Y, 0)
                ' Every matching placement is added, so a block inserted three times gives three
                ' BlockInfo entries.
                blockList.Add(info)
            Next
        Next
        Return blockList
    End Function

    ''' <summary>
    ''' 獲取CAD中的所有線段
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <param name="cadFileName">CAD檔名</param>
    ''' <returns>線段列表</returns>
    Public Function GetCadLines(doc As Document, cadFileName As String) As List(Of Line)
        Dim lineList As New List(Of Line)

        ' 步驟1: 收集圖紙中的所有CAD連結實例
        Dim targetCadInstance As ImportInstance = Nothing
        Dim cadFileNameOnly = IO.Path.GetFileName(cadFileName)
        With New FilteredElementCollector(doc) '收集所有CAD連結實例
            .OfClass(GetType(ImportInstance))
            For Each cadImport As ImportInstance In .Cast(Of ImportInstance)()
                Dim linkType = TryCast(doc.GetElement(cadImport.GetTypeId()), CADLinkType)
                If linkType Is Nothing Then Continue For

                Dim modelPath = If(linkType.IsExternalFileReference(), linkType.GetExternalFileReference().GetPath(), Nothing)
                If modelPath Is Nothing Then Continue For

                ' 使用ModelPathUtils將路徑轉換為可顯示路徑並獲取檔名
                Dim displayPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath)
                Dim fileName = IO.Path.GetFileName(displayPath)

                If String.Equals(fileName, cadFileNameOnly, StringComparison.OrdinalIgnoreCase) Then
                    targetCadInstance = cadImport
                    Exit For
                End If
            Next
        End With

        If targetCadInstance Is Nothing Then Return lineList
        ' Lines are read at the second level only: inside the drawing instance's symbol geometry,
        ' not inside nested blocks.
        Dim geomElem = targetCadInstance.Geometry(New Options()) '步驟2: 從CAD實例中找出所有的線段
        If geomElem Is Nothing Then Return lineList
        For Each geomObj As GeometryObject In geomElem
            Dim instance = TryCast(geomObj, GeometryInstance)
            If instance Is Nothing Then Continue For
            ' SymbolGeometry is untransformed geometry, and no instance Transform is applied to
            ' the lines collected here.
            For Each geometryObj In instance.SymbolGeometry
                ' The runtime type name must be exactly "Line", so arcs, ellipses and other curves
                ' are excluded before the cast.
                If geometryObj.GetType().Name = "Line" Then
                    Dim cadLine = TryCast(geometryObj, Autodesk.Revit.DB.Line)
                    If cadLine IsNot Nothing Then lineList.Add(cadLine)
                End If
            Next
        Next

        Return lineList
    End Function
    
    ''' <summary>
    ''' 獲取活動文件中的CAD圖層名稱
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <param name="cadName">指定的CAD名稱，預設為null表示獲取所有CAD的圖層</param>
    ''' <returns>圖層名稱列表</returns>
    Public Function GetCadLayerNames(doc As Document, Optional cadName As String = Nothing) As List(Of String)
        ' One list gathers layers from every selected drawing, so names are merged and
        ' de-duplicated across drawings in the order first met.
        Dim result = New List(Of String)()
        
        ' 查找所有活動的CAD連結 (ImportInstance)
        Dim cadImports = New FilteredElementCollector(doc) _
            .OfClass(GetType(ImportInstance)) _
            .Cast(Of ImportInstance)()
        
        ' 如果指定了CAD名稱，則只查找該CAD
        If cadName IsNot Nothing Then
            ' Only a drawing of exactly this name (case-sensitive) is selected.
            cadImports = cadImports.Where(Function(x) x.Name = cadName)
        End If
        
        ' 遍歷所有符合條件的CAD實例
        For Each importInst In cadImports
            ' Each drawing has its own Try, so an error in one is logged and the rest are still
            ' processed.
            Try
                ' 只處理鏈接的CAD
                If Not importInst.IsLinked Then Continue For

                ' 獲取導入實例的幾何元素
                Dim geomElem = importInst.Geometry(New Options())
                If geomElem Is Nothing Then Continue For
                
                ' 處理幾何元素中的所有對象
                ProcessAllCadGeometry(geomElem, result, doc)
            Catch ex As Exception
                ' 忽略處理過程中的錯誤，記錄日誌
                Debug.WriteLine($"處理 CAD 層時發生錯誤: {ex.Message}")
            End Try
        Next
        
        Return result
    End Function
    
    ''' <summary>
    ''' 遞歸處理 CAD 幾何元素及其所有子對象
    ''' </summary>
    Private Sub ProcessAllCadGeometry(geoElem As GeometryElement, result As List(Of String), doc As Document)
        ' Traversal is depth-first: an instance's own style is recorded after its nested geometry
        ' has been walked.
        For Each geoObj In geoElem
            Try
                ' 獲取所有裝飾圖形風格
                Dim graphicsStyleId As ElementId = Nothing
                
                ' 處理不同類型的幾何對象
                If TypeOf geoObj Is GeometryInstance Then
                    ' 對於實例，獲取其幾何元素並遞歸處理
                    Dim instance = TryCast(geoObj, GeometryInstance)
                    ' The instance's own style is kept even if reading its symbol geometry fails,
                    ' since that failure is caught separately below.
                    graphicsStyleId = instance.GraphicsStyleId
                    
                    ' 處理符號幾何中的所有幾何對象
                    Try
                        Dim symbolGeom = instance.GetSymbolGeometry()
                        If symbolGeom IsNot Nothing Then
                            ' 遞歸處理實例的所有幾何對象
                            ProcessAllCadGeometry(symbolGeom, result, doc)
                        End If
                    Catch ex As Exception
                        ' 忽略符號幾何獲取錯誤
                    End Try
                    
                ElseIf TypeOf geoObj Is Curve Then
                    ' 處理曲線
                    Dim geoCurve = TryCast(geoObj, Curve)
                    ' Curves include lines and arcs, so each curve's style contributes a layer.
                    graphicsStyleId = geoCurve.GraphicsStyleId
                    
                ElseIf TypeOf geoObj Is PolyLine Then
                    ' 處理折線
                    Dim geoPolyLine = TryCast(geoObj, PolyLine)
                    graphicsStyleId = geoPolyLine.GraphicsStyleId
                    
                ElseIf TypeOf geoObj Is Solid Then
                    ' 處理實體
                    Dim geoSolid = TryCast(geoObj, Solid)
                    graphicsStyleId = geoSolid.GraphicsStyleId
                End If
                
                ' 如果找到有效的圖形風格ID，則添加相應的圖層名稱
                If graphicsStyleId IsNot Nothing AndAlso graphicsStyleId <> ElementId.InvalidElementId Then
                    Dim style = TryCast(doc.GetElement(graphicsStyleId), GraphicsStyle)
                    If style IsNot Nothing AndAlso style.GraphicsStyleCategory IsNot Nothing Then
                        ' The layer name is the name of the style's category.
                        Dim layerName = style.GraphicsStyleCategory.Name
                        ' Contains is a case-sensitive linear search, so names differing only in
                        ' case are both kept.
                        If Not String.IsNullOrEmpty(layerName) AndAlso Not result.Contains(layerName) Then
                            result.Add(layerName)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' 忽略單個對象處理錯誤
                Debug.WriteLine($"處理幾何對象時發生錯誤: {ex.Message}")
            End Try
        Next
    End Sub
    
    ''' <summary>
    ''' 獲取活動文件中的所有CAD信息
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <returns>CAD資訊列表</returns>
    Public Function GetCadInfo(doc As Document) As List(Of CadInfo)
        Dim result = New List(Of CadInfo)()
        
        ' 查找所有活動的CAD連結 (ImportInstance)
        Dim cadImports = New FilteredElementCollector(doc) _
            .OfClass(GetType(ImportInstance)) _
            .Cast(Of ImportInstance)()
        
        ' 遍歷所有符合條件的CAD實例
        For Each importInst In cadImports
            ' A failure for one instance drops only that instance's CadInfo and logs the error.
            Try
                ' 創建CAD信息對象
                Dim info As New CadInfo()
                
                ' 獲取名稱
                info.Name = importInst.Name
                
                ' 是否為活動的CAD（鏈接的CAD）
                info.IsLinked = importInst.IsLinked
                
                ' 初始化圖層列表
                info.LayerNames = New List(Of String)
                
                ' 嘗試獲取路徑（使用CADLinkType獲取路徑信息）
                Try
                    ' This uses GetAbsolutePath, while the file-name lookups above use GetPath.
                    Dim linkType = TryCast(doc.GetElement(importInst.GetTypeId()), CADLinkType)
                    If linkType IsNot Nothing Then
                        ' A type without an external reference makes GetExternalFileReference
                        ' fail, which lands in the Catch; if the type is not a CADLinkType, Path
                        ' stays Nothing.
                        info.Path = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkType.GetExternalFileReference().GetAbsolutePath())
                    End If
                Catch
                    ' 忽略路徑獲取錯誤
                    info.Path = "無法獲取路徑"
                End Try
                
                ' 獲取圖層名稱（只有鏈接的CAD才有圖層信息）
                If importInst.IsLinked Then
                    ' Passing the instance name selects drawings of this exact name.
                    ' LayerNames is never Nothing, because imported drawings keep the empty
                    ' list set above.
                    info.LayerNames = GetCadLayerNames(doc, importInst.Name)
                End If
                
                ' Imported drawings are still listed, with IsLinked False and an empty layer list.
                result.Add(info)
            Catch ex As Exception
                ' 忽略處理過程中的錯誤，記錄日誌
                Debug.WriteLine($"獲取 CAD 信息時發生錯誤: {ex.Message}")
            End Try
        Next
        
        Return result
    End Function
    
    ''' <summary>
    ''' CAD資訊類別
    ''' </summary>
    Public Class CadInfo
        ''' <summary>
        ''' CAD名稱
        ''' </summary>
        Public Property Name As String
        
        ''' <summary>
        ''' 是否為鏈接的CAD（而非導入的）
        ''' </summary>
        Public Property IsLinked As Boolean
        
        ''' <summary>
        ''' CAD路徑
        ''' </summary>
        Public Property Path As String
        
        ''' <summary>
        ''' 圖層名稱列表
        ''' </summary>
        Public Property LayerNames As List(Of String)
    End Class

    ''' <summary>
    ''' 根據指定的分類獲取族的名稱
    ''' </summary>
    Public Function GetFamilyNamesByCategory(doc As Document, bic As BuiltInCategory) As List(Of String)
        Dim familyNames As New List(Of String)

        ' OfClass and OfCategory both narrow the same collector, so only family types of the given
        ' category are read.
        With New FilteredElementCollector(doc)
            .OfClass(GetType(FamilySymbol))
            .OfCategory(bic)
            For Each ele As Element In .ToElements
                Dim symbol = CType(ele, FamilySymbol)
                ' Families with several types are listed once; Contains is case-sensitive and
                ' order follows the collector.
                If Not familyNames.Contains(symbol.Family.Name) Then familyNames.Add(symbol.Family.Name)
            Next
        End With

        Return familyNames
    End Function
    ''' <summary>
    ''' 根據指定分類和族名稱獲取族類型的名稱
    ''' </summary>
    Public Function GetFamilyTypes(doc As Document, bic As BuiltInCategory, familyName As String) As List(Of String)
        Dim familyTypes As New List(Of String)

        With New FilteredElementCollector(doc)
            .OfClass(GetType(FamilySymbol))
            .OfCategory(bic)
            For Each ele As Element In .ToElements
                Dim symbol = CType(ele, FamilySymbol)
                ' The family name must match exactly, including case.
                If symbol.FamilyName <> familyName Then Continue For
                If Not familyTypes.Contains(symbol.Name) Then familyTypes.Add(symbol.Name)
            Next
        End With

        Return familyTypes
    End Function
    ''' <summary>
    ''' The MEP categories whose family types the family insert command places from CAD blocks.
    ''' </summary>
    Public Function GetMepBuiltInCategories() As List(Of BuiltInCategory)
        ' A new list is built on each call, so a caller may change it without affecting other
        ' callers; it holds twelve categories.
        Return New List(Of BuiltInCategory) From {
            BuiltInCategory.OST_PipeFitting, BuiltInCategory.OST_PipeAccessory,
            BuiltInCategory.OST_DuctFitting, BuiltInCategory.OST_DuctAccessory, BuiltInCategory.OST_DuctTerminal,
            BuiltInCategory.OST_MechanicalEquipment, BuiltInCategory.OST_PlumbingFixtures, BuiltInCategory.OST_Sprinklers,
            BuiltInCategory.OST_ElectricalFixtures, BuiltInCategory.OST_ElectricalEquipment,
            BuiltInCategory.OST_LightingFixtures, BuiltInCategory.OST_LightingDevices}
    End Function

    ''' <summary>
    ''' 根據分類、族名稱和類型名稱獲取FamilySymbol
    ''' </summary>
    Public Function FindFamilySymbol(doc As Document, bic As BuiltInCategory, famName As String, famType As String) As FamilySymbol
        Dim collector As New FilteredElementCollector(doc)
        ' FilteredElementCollector filters apply to the collector itself, so iterating it
        ' afterwards yields only filtered types.
        collector.OfClass(GetType(FamilySymbol)).OfCategory(bic)
        For Each ele As Element In collector
            Dim fs As FamilySymbol = CType(ele, FamilySymbol)
            ' The first family type whose family and type names both match exactly is returned;
            ' Nothing if none does.
            If fs.Family IsNot Nothing AndAlso fs.Family.Name = famName AndAlso fs.Name = famType Then Return fs
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 取得所連接到指定連接器的元件
    ''' </summary>
    Public Function GetConnectorRef(conn As Connector) As Element
        Dim connectedElement As Element = Nothing
        ' When several references qualify, the last one in AllRefs wins.
        For Each cref As Connector In conn.AllRefs
            ' The End check is on the given connector, not the reference, so a non-End connector
            ' always gives Nothing; comparing owner ids excludes the connector's own element, and
            ' And evaluates all three tests.
            If cref.IsConnected And conn.ConnectorType = Autodesk.Revit.DB.ConnectorType.End And conn.Owner.Id.ToString <> cref.Owner.Id.ToString Then
                connectedElement = cref.Owner
            End If
        Next
        Return connectedElement

    End Function

    Public Function GetFittingTypesOfPartType(doc As Document, partType As Integer) As IEnumerable(Of FamilySymbol)
        ' The query is deferred, so the collector runs each time the result is enumerated;
        ' families without the part type parameter give Nothing from the ?. and are excluded.
        Dim fittingTypes = From c As FamilySymbol In (New FilteredElementCollector(doc).WhereElementIsElementType().OfCategory(BuiltInCategory.OST_PipeFitting).OfClass(GetType(FamilySymbol)))
                           Where c.Family.Parameter(BuiltInParameter.FAMILY_CONTENT_PART_TYPE)?.AsInteger = partType
                           Select c
        Return fittingTypes
    End Function

    ''' <summary>
    ''' 取得元件的所有管件
    ''' </summary>
    Public Function GetConnectors(e As Element) As ConnectorSet
        ' Nothing is returned for family instances without an MEP model or connector manager, and
        ' for elements that are neither family instances nor MEPCurve.
        Dim connectors As ConnectorSet = Nothing

        If TypeOf e Is FamilyInstance Then
            Dim model As MEPModel = CType(e, FamilyInstance).MEPModel
            If model IsNot Nothing AndAlso model.ConnectorManager IsNot Nothing Then
                connectors = model.ConnectorManager.Connectors
            End If

        Else
            ' Debug.Assert runs only in debug builds; release builds fall through to the type
            ' test.
            Debug.Assert(e.GetType().IsSubclassOf(GetType(MEPCurve)), "expected all candidate connector provider elements to be either family instances or derived from MEPCurve")
            If TypeOf e Is MEPCurve Then
                connectors = CType(e, MEPCurve).ConnectorManager.Connectors
            End If
        End If

        Return connectors
    End Function

    ''' <summary>
    ''' 複製管線，並以直線繪製
    ''' </summary>
    Public Function DrawPipe(doc As Document, pipe As MEPCurve, p1 As XYZ, p2 As XYZ) As MEPCurve
        ' Every failure, including exceptions, returns Nothing, so callers cannot tell causes
        ' apart.
        Try
            ' 檢查輸入參數
            If pipe Is Nothing OrElse p1 Is Nothing OrElse p2 Is Nothing Then
                Return Nothing
            End If

            ' 檢查兩點距離是否太近
            If p1.DistanceTo(p2) < 0.01 Then
                Return Nothing
            End If

            ' 複製管線
            Dim newPipeIds = ElementTransformUtils.CopyElement(doc, pipe.Id, XYZ.Zero)
            If newPipeIds Is Nothing OrElse newPipeIds.Count = 0 Then
                Return Nothing
            End If

            ' 獲取複製的管線
            Dim newPipeId = newPipeIds.First()
            Dim newPipe = TryCast(doc.GetElement(newPipeId), MEPCurve)
            If newPipe Is Nothing Then
                Return Nothing
            End If

            ' 取得管線的LocationCurve並設定為直線
            Dim locCurve = TryCast(newPipe.Location, LocationCurve)
            If locCurve Is Nothing Then
                Return Nothing
            End If

            ' 創建新的線段並應用到管線
            Dim newLine = Line.CreateBound(p1, p2)
            ' Assigning the curve moves the copy onto the p1–p2 segment.
            locCurve.Curve = newLine

            Return newPipe
        Catch ex As Exception
            ' 處理異常
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 連接兩根管線，以彎頭相連
    ''' </summary>
    Public Function ConnectTwoPipesWithElbow(doc As Document, pipe1 As MEPCurve, pipe2 As MEPCurve) As Element
        ' 檢查輸入參數
        If doc Is Nothing OrElse pipe1 Is Nothing OrElse pipe2 Is Nothing Then
            Return Nothing
        End If

        ' 獲取兩根管線的最近連接端點
        Dim minDistance As Double = Double.MaxValue
        Dim closestConnector1 As Connector = Nothing
        Dim closestConnector2 As Connector = Nothing

        ' 遍歷管線1的所有連接器
        For Each c1 As Connector In pipe1.ConnectorManager.Connectors
            ' 遍歷管線2的所有連接器
            For Each c2 As Connector In pipe2.ConnectorManager.Connectors
                Dim distance = c1.Origin.DistanceTo(c2.Origin)
                ' Strict less-than keeps the first pair found when distances tie.
                If distance < minDistance Then
                    minDistance = distance
                    closestConnector1 = c1
                    closestConnector2 = c2
                End If
            Next
        Next

        ' 檢查是否找到有效的連接器
        If closestConnector1 Is Nothing OrElse closestConnector2 Is Nothing Then
            Return Nothing
        End If

        ' 創建彎頭連接兩根管線
        Try
            ' If Revit cannot create the elbow, the exception is caught and Nothing is returned.
            Dim elbow = doc.Create.NewElbowFitting(closestConnector1, closestConnector2)
            Return elbow
        Catch ex As Exception
            ' 彎頭創建失敗，可能是因為管線類型不兼容或其他原因
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 獲取元件的註解
    ''' </summary>
    Public Function GetElementComments(elem As Element) As String
        ' The instance Comments parameter is read; an empty string is returned when it is missing
        ' or not text.
        Dim param = elem.Parameter(BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS)
        If param IsNot Nothing AndAlso param.StorageType = StorageType.String Then
            Return param.AsString()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' 設定元件的註解
    ''' </summary>
    Public Function SetElementComments(doc As Document, elem As Element, comments As String) As Boolean
        Dim param = elem.Parameter(BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS)
        If param IsNot Nothing AndAlso param.StorageType = StorageType.String Then
            Try
                ' The exception thrown here is caught by this method's own Catch, so outside a
                ' transaction the result is simply False.
                If Not doc.IsModifiable Then
                    Throw New InvalidOperationException("請在 Transaction 內呼叫")
                End If
                param.Set(comments)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        ' False also covers elements without a text Comments parameter.
        Return False
    End Function

    ''' <summary>
    ''' 繪製模型線
    ''' </summary>
    ''' <param name="doc">Revit文件</param>
    ''' <param name="p1">起點座標</param>
    ''' <param name="p2">終點座標</param>
    ''' <returns>建立的模型線物件</returns>
    Public Function DrawModelLine(doc As Document, p1 As XYZ, p2 As XYZ) As ModelLine
        Try
            ' 檢查輸入參數
            If doc Is Nothing OrElse p1 Is Nothing OrElse p2 Is Nothing Then
                ' Every error, including this one, is wrapped at the Catch below, so callers get
                ' an Exception whose inner exception holds the cause.
                Throw New ArgumentNullException("輸入參數不能為空")
            End If

            ' 檢查兩點距離是否有效
            Dim distance = p1.DistanceTo(p2)
            ' The limit is 0.001 ft, about 0.3 mm.
            If distance < 0.001 Then
                Throw New InvalidOperationException("兩點距離太近，無法繪製模型線")
            End If

            ' 創建線段
            Dim lineCurve = Line.CreateBound(p1, p2)

            ' 創建工作平面（用於放置模型線）
            Dim workPlane = CreatePlaneFromLine(lineCurve)
            Dim sketch = SketchPlane.Create(doc, workPlane)

            ' 創建模型線
            Dim newModelLine As ModelLine = DirectCast(doc.Create.NewModelCurve(lineCurve, sketch), ModelLine)

            Return newModelLine
        Catch ex As Exception
            Throw New Exception($"繪製模型線失敗: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' 從線段創建工作平面
    ''' </summary>
    Private Function CreatePlaneFromLine(sourceLine As Line) As Plane
        Try
            Dim start = sourceLine.GetEndPoint(0)
            Dim [end] = sourceLine.GetEndPoint(1)
            Dim direction = ([end] - start).Normalize()

            ' 選擇一個不與線段方向平行的參考向量
            Dim reference As XYZ
            ' The reference is Z unless the line is almost vertical (|Z| at least 0.99), where a
            ' cross product with Z would be close to zero.
            If Math.Abs(direction.Z) < 0.99 Then
                reference = XYZ.BasisZ
            Else
                reference = XYZ.BasisX
            End If

            ' 創建垂直於線段的法線
            Dim normal = direction.CrossProduct(reference).Normalize()

            ' 如果法線長度為零，使用不同的參考向量
            If normal.IsZeroLength() Then
                reference = XYZ.BasisY
                normal = direction.CrossProduct(reference).Normalize()
            End If

            ' The plane passes through the start point, and its normal is perpendicular to the
            ' direction, so both ends lie on it.
            Return Plane.CreateByNormalAndOrigin(normal, start)
        Catch
            ' 如果創建失敗，返回默認XY平面
            Return Plane.CreateByNormalAndOrigin(XYZ.BasisZ, XYZ.Zero)
        End Try
    End Function

    ''' <summary>
    ''' Result of GetCadBlocksByName: Rotation is in radians from 0 to 2π, and Origin always has
    ''' Z = 0.
    ''' </summary>
    Public Class BlockInfo
        ''' <summary>
        ''' Name is the block name with the file-name prefix removed.
        ''' </summary>
        Public Property Name As String
        Public Property Origin As XYZ
        Public Property Rotation As Double
    End Class

End Module
