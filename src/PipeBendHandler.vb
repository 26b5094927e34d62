#Region "import"
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.UI
#End Region

''' <summary>
''' Runs as a Revit external event handler. The caller fills Document, Pipes, Offset and Angle
''' before raising the event, and Execute reads them when Revit runs the handler.
''' </summary>
Public Class PipeBendHandler
    Implements IExternalEventHandler

    Public Property Document As Document
    Public Property Pipes As List(Of MEPCurve)
    ''' <summary>
    ''' Offset is in Revit internal length units (feet) and is added to endpoint Z and to the offset
    ''' parameter. Angle is in degrees and is converted to radians in Execute.
    ''' </summary>
    Public Property Offset As Double
    Public Property Angle As Double

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        ' An offset of 0 asks for no bend, so the couplings are left in place.
        If Document Is Nothing OrElse Pipes Is Nothing OrElse Pipes.Count = 0 OrElse Offset = 0 Then Exit Sub

        ' 1. 記錄原始高度
        Dim pipeZMap As New Dictionary(Of ElementId, List(Of Double))()
        ' Captures each selected pipe's endpoint heights before any edit. Only pipes whose
        ' location is a straight Line get an entry.
        For Each pipe In Pipes
            Dim locCurve = TryCast(pipe.Location, LocationCurve)
            If locCurve IsNot Nothing Then
                Dim ln = TryCast(locCurve.Curve, Line)
                If ln IsNot Nothing Then
                    pipeZMap(pipe.Id) = New List(Of Double) From {
                    ln.GetEndPoint(0).Z, ln.GetEndPoint(1).Z
                }
                End If
            End If
        Next

        ' 2. 批次找連續聯軸器
        Dim couplingGroups As New List(Of Tuple(Of FamilyInstance, MEPCurve, Connector, MEPCurve, Connector))
        ' Keeps a fitting reached from two selected pipes, or from two connectors, from being
        ' grouped twice.
        Dim usedCouplings As New HashSet(Of ElementId)
        For Each pipe In Pipes
            For Each conn As Connector In pipe.ConnectorManager.Connectors
                If Not conn.IsConnected Then Continue For
                For Each ref As Connector In conn.AllRefs
                    Dim owner = ref.Owner
                    If TypeOf owner Is FamilyInstance Then
                        Dim fi = CType(owner, FamilyInstance)
                        If Not usedCouplings.Contains(fi.Id) Then
                            Dim symbol = fi.Symbol
                            ' Only family instances whose family part-type parameter equals 13 are
                            ' collected here.
                            If symbol IsNot Nothing AndAlso symbol.Family.Parameter(BuiltInParameter.FAMILY_CONTENT_PART_TYPE).AsInteger() = 13 Then
                                Dim connectors = fi.MEPModel.ConnectorManager.Connectors.Cast(Of Connector).ToList()
                                Dim coupledPipes As New List(Of Tuple(Of MEPCurve, Connector))
                                For Each c2 In connectors
                                    If c2.IsConnected Then
                                        For Each r2 As Connector In c2.AllRefs
                                            Dim pipe2 = TryCast(r2.Owner, MEPCurve)
                                            If pipe2 IsNot Nothing Then
                                                coupledPipes.Add(Tuple.Create(pipe2, r2))
                                            End If
                                        Next
                                    End If
                                Next
                                ' A group needs exactly two connected pipes on the fitting.
                                ' Fittings with any other count are neither deleted nor reworked.
                                If coupledPipes.Count = 2 Then
                                    couplingGroups.Add(Tuple.Create(fi, coupledPipes(0).Item1, coupledPipes(0).Item2, coupledPipes(1).Item1, coupledPipes(1).Item2))
                                    usedCouplings.Add(fi.Id)
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next

        ' 3. 刪除所有聯軸器
        Using tx As New Transaction(Document, "預處理：刪除所有聯軸器")
            ' Fittings are deleted and committed in their own transaction before geometry changes,
            ' so the pipe ends they held can be moved freely afterwards.
            tx.Start()
            For Each group In couplingGroups
                Document.Delete(group.Item1.Id)
            Next
            tx.Commit()
        End Using

        Dim angleRad = Me.Angle * Math.PI / 180
        ' Each pipe is shortened by half the horizontal run the sloped pipe needs. With Offset 1
        ' and Angle 45°, tan is 1 and the retreat is 0.5 per end, giving a 1 ft run for a 1 ft
        ' rise. At Angle 0, tan is 0 and the retreat is 0.
        Dim retreat = If(Math.Tan(angleRad) <> 0, Math.Abs(Me.Offset / Math.Tan(angleRad) / 2), 0)
        ' Half the offset, e.g. 0.5 for an offset of 1. This is how close a retreated end must be
        ' to the recorded heights for the pipe to count as still at its original level.
        Dim tolerance = Math.Abs(Me.Offset) * 0.5

        ' 4. 批次處理管線
        Dim processedMainPipes As New HashSet(Of ElementId)
        Using tx As New Transaction(Document, "批量管路翻彎/補斜管")
            tx.Start()
            For Each group In couplingGroups
                Dim pipeA = group.Item2, connA = group.Item3
                Dim pipeB = group.Item4, connB = group.Item5

                Dim endA = RetreatPipeEnd(pipeA, connA, retreat)
                Dim endB = RetreatPipeEnd(pipeB, connB, retreat)

                ' Only selected pipes are raised. A pipe is raised once, through
                ' processedMainPipes, so a pipe between two couplings does not get its offset
                ' added twice.
                Dim isPipeAInSelection = Pipes.Any(Function(x) x.Id = pipeA.Id)
                Dim isPipeBInSelection = Pipes.Any(Function(x) x.Id = pipeB.Id)

                If isPipeAInSelection AndAlso Not processedMainPipes.Contains(pipeA.Id) Then
                    Dim sel1 = pipeZMap(pipeA.Id)(0)
                    Dim sel2 = pipeZMap(pipeA.Id)(1)
                    Dim connA_Z = endA.Z
                    If Math.Abs(connA_Z - sel1) < tolerance AndAlso Math.Abs(connA_Z - sel2) < tolerance Then
                        ' The new end is moved up by the same amount the offset parameter raises
                        ' the whole pipe, so the sloped pipe meets the raised run.
                        endA = endA.Add(New XYZ(0, 0, Me.Offset))
                        SetMepCurveOffset(pipeA, Me.Offset)
                        processedMainPipes.Add(pipeA.Id)
                    End If
                End If
                If isPipeBInSelection AndAlso Not processedMainPipes.Contains(pipeB.Id) Then
                    Dim sel1 = pipeZMap(pipeB.Id)(0)
                    Dim sel2 = pipeZMap(pipeB.Id)(1)
                    Dim connB_Z = endB.Z
                    If Math.Abs(connB_Z - sel1) < tolerance AndAlso Math.Abs(connB_Z - sel2) < tolerance Then
                        endB = endB.Add(New XYZ(0, 0, Me.Offset))
                        SetMepCurveOffset(pipeB, Me.Offset)
                        processedMainPipes.Add(pipeB.Id)
                    End If
                End If

                ' Bridges the two retreated ends, one possibly raised, with a new pipe copied from
                ' pipeA, then adds elbows at both joints. If no pipe is drawn, no elbows are added
                ' and the gap stays open.
                Dim pipeC = RevitAPIUtils.DrawPipe(Document, pipeA, endA, endB)
                If pipeC IsNot Nothing Then
                    RevitAPIUtils.ConnectTwoPipesWithElbow(Document, pipeA, pipeC)
                    RevitAPIUtils.ConnectTwoPipesWithElbow(Document, pipeB, pipeC)
                End If
            Next
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Moves the pipe end that sits at the connector inward by retreatFt and returns the new end
    ''' point. For a pipe from (0,0,0) to (10,0,0) with the connector at the far end and a retreat
    ''' of 0.5, the line becomes (0,0,0)–(9.5,0,0) and (9.5,0,0) is returned.
    ''' </summary>
    Private Function RetreatPipeEnd(pipe As MEPCurve, conn As Connector, retreatFt As Double) As XYZ
        ' Without a retreat the end stays at the connector.
        Dim newEnd = conn.Origin
        Dim locCurve As LocationCurve = TryCast(pipe.Location, LocationCurve)
        If locCurve Is Nothing OrElse retreatFt = 0R Then Return newEnd
        Dim ln As Line = TryCast(locCurve.Curve, Line)
        If ln Is Nothing Then Return newEnd
        Dim p0 = ln.GetEndPoint(0)
        Dim p1 = ln.GetEndPoint(1)
        Dim isP0 = p0.IsAlmostEqualTo(conn.Origin)
        Dim dir = (p1 - p0).Normalize()
        ' When the start point does not match the connector origin, the far end is taken as the
        ' connector end.
        If isP0 Then
            Dim newP0 = p0 + dir * retreatFt
            locCurve.Curve = Line.CreateBound(newP0, p1)
            newEnd = newP0
        Else
            Dim newP1 = p1 - dir * retreatFt
            locCurve.Curve = Line.CreateBound(p0, newP1)
            newEnd = newP1
        End If
        Return newEnd
    End Function

    Private Sub SetMepCurveOffset(mepCurve As MEPCurve, offsetFt As Double)
        Dim param = mepCurve.Parameter(BuiltInParameter.RBS_OFFSET_PARAM)
        ' A missing or read-only offset parameter leaves the pipe's elevation unchanged without
        ' raising an error.
        If param Is Nothing OrElse param.IsReadOnly Then Return
        Dim origin = param.AsDouble()
        ' The offset is added to the current value, so each call shifts the pipe again.
        param.Set(origin + offsetFt)
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        ' The name Revit reports for this external event.
        Return "PipeBendHandler"
    End Function

End Class
