Imports System.Globalization
Imports System.IO

''' <summary>
''' Plays the host for one model file: a drawing with its beams, a joint, the rule's Query and
''' CreateObjects, the objects it made and its pages; with property edits, Load and CreateObjects
''' again on a fresh rule instance.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 2 for a wrong argument count, 1 when a step inside the Try throws (after printing
    ''' its message) and 0 otherwise; a bad line in the file throws before the Try and is not caught
    ''' here.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("usage: Example MODELFILE")
            Return 2
        End If
        Dim ruleName As String = Nothing, picks As New List(Of FilerObject), beams As New List(Of FilerObject)
        Dim startPoint As Point3d = Nothing, endPoint As Point3d = Nothing, edits As New List(Of String())
        DocumentManager.NewDrawing()
        ' Trimming comes first, so lines that are blank or start with # after leading spaces are
        ' skipped.
        For Each line As String In File.ReadAllLines(args(0)).Select(Function(l) l.Trim()).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
            Dim words As String() = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Select Case words(0)
                Case "rule" : ruleName = words(1)
                Case "beam"
                    ' Words between the keyword and the last two form the name, joined by single
                    ' spaces: "beam HEA 200 0,0,0 6000,0,0" gives "HEA 200" from (0,0,0) to
                    ' (6000,0,0).
                    Dim beam As New StraightBeam(String.Join(" ", words.Skip(1).Take(words.Length - 3)), ToPoint(words(words.Length - 2)), ToPoint(words.Last), Vector3d.kZAxis)
                    beam.WriteToDb()
                    beams.Add(beam)
                ' Numbers are 1-based positions among the beam lines read so far, so a select line
                ' can only name beams above it.
                Case "select" : picks.AddRange(words.Skip(1).Select(Function(n) beams(CInt(n) - 1)))
                Case "start" : startPoint = ToPoint(words(1))
                Case "end" : endPoint = ToPoint(words(1))
                ' Splits the text after "set " at the first "=" only: "set Gap=1=2" gives key
                ' "Gap" and value "1=2"; spaces around "=" are kept in both.
                Case "set" : edits.Add(line.Substring(4).Split("="c, 2))
                Case Else : Throw New InvalidDataException("Unknown line: " & line)
            End Select
        Next

        Dim joint As New Joint
        joint.WriteToDb()
        Dim rule As IRule = NewRule(ruleName)
        rule.JointId = joint.GetObjectId()
        Dim saved As New Filer
        Try
            ' Query must run before CreateObjects; it gets the picks and the two points through
            ' ScriptedUI.
            rule.Query(New ScriptedUI(picks, startPoint, endPoint))
            rule.CreateObjects()
            PrintObjects(joint)
            rule.Save(saved)
            PrintPages(rule, saved)
            If edits.Count > 0 Then
                For Each edit As String() In edits
                    ' Only keys the rule saved can be set; an unknown key ends the run through the
                    ' Catch with exit code 1.
                    If Not saved.Items.ContainsKey(edit(0)) Then Throw New KeyNotFoundException("No saved value " & edit(0))
                    Dim valueType As Type = saved.Items(edit(0)).GetType()
                    ' Converts to the saved value's own type, by member name for an enum and with
                    ' the invariant culture otherwise: a saved Double with "set Gap=12.5" becomes
                    ' 12.5 in any locale.
                    saved.Items(edit(0)) = If(valueType.IsEnum, [Enum].Parse(valueType, edit(1)), Convert.ChangeType(edit(1), valueType, CultureInfo.InvariantCulture))
                    Console.WriteLine($"set {edit(0)} = {edit(1)}")
                Next
                ' A fresh instance on the same joint, so the second CreateObjects works only from
                ' what Load read back.
                rule = NewRule(ruleName)
                rule.JointId = joint.GetObjectId()
                rule.Load(saved)
                rule.CreateObjects()
                PrintObjects(joint)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Any name other than exactly "Paneled", including no rule line at all, gives the OneRun rule.
    ''' </summary>
    Private Function NewRule(Name As String) As IRule
        Return If(Name = "Paneled", New BellaZo.Norvolio_Paneled(), DirectCast(New BellaZo.Norvolio_OneRun(), IRule))
    End Function

    ''' <summary>
    ''' "1.5,0,-2" gives (1.5, 0, -2) in any locale; components after the third are ignored.
    ''' </summary>
    Private Function ToPoint(Text As String) As Point3d
        Dim c As Double() = Text.Split(","c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()
        Return New Point3d(c(0), c(1), c(2))
    End Function

    Private Sub PrintObjects(Joint As Joint)
        Console.WriteLine($"Created objects: {Joint.CreatedObjects.Count}")
        ' Names a connected object by the JointTransferId of the entry holding that same object,
        ' or by its Role when no entry holds it or the id is Nothing.
        Dim names As Func(Of IEnumerable(Of FilerObject), String) =
            Function(objs) String.Join(", ", objs.Select(Function(o) If(Joint.CreatedObjects.FirstOrDefault(Function(c) c.CreatedObject Is o)?.JointTransferId, o.Role)))
        For Each c As CreatedObjectInformation In Joint.CreatedObjects
            Dim o As FilerObject = c.CreatedObject
            Dim text As String
            ' The first matching TypeOf wins, so cases for derived types must come before those of
            ' their bases.
            Select Case True
                Case TypeOf o Is SpecialPart
                    text = $"at {DirectCast(o, SpecialPart).CenterPoint} block {DirectCast(o, SpecialPart).BlockName}"
                Case TypeOf o Is PolyBeam
                    text = "through " & String.Join(" ", DirectCast(o, PolyBeam).Polyline.Vertices.Select(Function(v) v.ToString()))
                Case TypeOf o Is StraightBeam
                    text = $"from {DirectCast(o, StraightBeam).GetPointAtStart()} to {DirectCast(o, StraightBeam).GetPointAtEnd()}"
                Case TypeOf o Is Plate
                    text = "corners " & String.Join(" ", DirectCast(o, Plate).Corners.Select(Function(v) v.ToString()))
                Case TypeOf o Is WeldPoint
                    text = $"at {DirectCast(o, WeldPoint).Point} connects {names(DirectCast(o, WeldPoint).ConnectedObjects)}"
                Case TypeOf o Is InfinitMidScrewBoltPattern
                    Dim b = DirectCast(o, InfinitMidScrewBoltPattern)
                    text = $"at {b.Point} {b.Nx}x{b.Ny} M{b.ScrewDiameter} connects {names(b.ConnectedObjects)}"
                Case Else
                    text = ""
            End Select
            Console.WriteLine($"  {c.JointTransferId,-15} {o.GetType().Name,-27} {o.Role,-12} {text}")
        Next
    End Sub

    ''' <summary>
    ''' Controls are matched to pages by their 0-based Page, while headings count from 1; a control
    ''' whose Key was not saved throws, ending the run through Main's Catch.
    ''' </summary>
    Private Sub PrintPages(Rule As IRule, Saved As Filer)
        Dim pages As New RuleUIBuilder
        Rule.GetRulePages(pages)
        For i As Integer = 0 To pages.Pages.Count - 1
            Dim page As Integer = i
            Console.WriteLine($"Page {i + 1}: {AstCrtlDb.Instance.readUPS_PRP(pages.Pages(i))}")
            For Each c In pages.Controls.Where(Function(x) x.Page = page)
                Console.WriteLine($"  {c.Label,-28} {c.Key,-24} {Saved.Items(c.Key)}")
            Next
        Next
    End Sub
End Module
