' Stand-in for Advance Steel's host services (profiles, rule tables, texts, settings) and the
' rule interfaces (ConstructionTypes) as this plug-in calls them, with a joint, a filer, a scripted
' UI and a page builder for the host's part. Not Autodesk code.
Imports System.Data
Imports System.IO
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Geometry

Namespace Autodesk.AdvanceSteel.DotNetRoots.Units
    Public Class Unit
        Public Enum eUnitType
            kDistance = 0
            kAngle = 1
        End Enum
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
    ''' <summary>Reads tab-separated tables: lines starting with # are comments, the first other
    ''' line the column names; a column is Int32 when all its values are whole numbers, Double when
    ''' all are numbers, else String.</summary>
    Friend Module TextTables
        Friend Function Read(FilePath As String, TableName As String) As DataTable
            Dim lines As String() = File.ReadAllLines(FilePath).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).ToArray
            Dim names As String() = lines(0).Split(ControlChars.Tab)
            Dim rows As List(Of String()) = lines.Skip(1).Select(Function(l) l.Split(ControlChars.Tab)).ToList
            Dim dt As New DataTable(TableName)
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            For c As Integer = 0 To names.Length - 1
                Dim col As Integer = c
                Dim values As List(Of String) = rows.Select(Function(r) If(col < r.Length, r(col), "")).ToList
                Dim d As Double
                Dim i As Integer
                Dim type As Type = GetType(String)
                If values.All(Function(v) Integer.TryParse(v, Globalization.NumberStyles.Integer, inv, i)) Then
                    type = GetType(Integer)
                ElseIf values.All(Function(v) Double.TryParse(v, Globalization.NumberStyles.Float, inv, d)) Then
                    type = GetType(Double)
                End If
                dt.Columns.Add(names(c), type)
            Next
            For Each r As String() In rows
                dt.Rows.Add(Enumerable.Range(0, names.Length).Select(Function(c) CObj(Convert.ChangeType(If(c < r.Length, r(c), ""), dt.Columns(c).DataType, inv))).ToArray)
            Next
            Return dt
        End Function
    End Module

    ''' <summary>The rule tables: one file a table in the Data folder beside the program; table
    ''' names match whatever their case, as in the host's database.</summary>
    Public Class AstorRules
        Public Shared ReadOnly Property Instance As New AstorRules
        Private Shared Function TablePath(Name As String) As String
            Return Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Data"), "*.txt").FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), Name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function TableExist(Name As String) As Boolean
            Return TablePath(Name) IsNot Nothing
        End Function
        Public Function ReadTable(Name As String) As DataTable
            Return TextTables.Read(TablePath(Name), Name)
        End Function
    End Class

    ''' <summary>The rules' texts by id (Data/Texts.txt: Id, Text).</summary>
    Public Class AstCrtlDb
        Public Shared ReadOnly Property Instance As New AstCrtlDb
        Private m_Texts As Dictionary(Of Integer, String)
        Private Function Text(Id As Integer) As String
            If m_Texts Is Nothing Then
                m_Texts = AstorRules.Instance.ReadTable("Texts").AsEnumerable().ToDictionary(Function(r) CInt(r(0)), Function(r) CStr(r(1)))
            End If
            Dim s As String = Nothing
            Return If(m_Texts.TryGetValue(Id, s), s, "")
        End Function
        Public Function readGUI_PRP(Id As Integer) As String
            Return Text(Id)
        End Function
        Public Function readUPS_PRP(Id As Integer) As String
            Return Text(Id)
        End Function
    End Class

    ''' <summary>The host's defaults (HostData/Settings.txt: Name, Value).</summary>
    Public Class AstorSettings
        Public Shared ReadOnly Property Instance As New AstorSettings
        Private ReadOnly m_Values As Dictionary(Of String, String) =
            TextTables.Read(Path.Combine(AppContext.BaseDirectory, "HostData", "Settings.txt"), "Settings").AsEnumerable().ToDictionary(Function(r) CStr(r("Name")), Function(r) CStr(r("Value")))
        Public Function GetDefaultString(Name As String) As String
            Return m_Values(Name)
        End Function
        Public Function GetDefaultDouble(Name As String) As Double
            Return Double.Parse(m_Values(Name), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Profiles
    Public Class ProfileName
        Public ReadOnly FullName As String
        Public Sub New(FullName As String)
            Me.FullName = FullName
        End Sub
    End Class

    Public Class ProfileDSTVValues
        Public Enum eDSTVType
            kIBeam = 1
            eIType = 1
            kAngle = 2
            eLType = 2
            kUnevenAngle = 3
            kTSeries = 4
            eUType = 5
            eHOLType = 6
        End Enum
        Public Property DSTVType As eDSTVType
        Public Property H1 As Double
        Public Property B1 As Double
        Public Property W1 As Double
        Public Property W2 As Double
    End Class

    Public Class ProfileType
        Private ReadOnly m_Values As ProfileDSTVValues
        Public ReadOnly WeightPerMetre As Double
        Friend Sub New(Values As ProfileDSTVValues, WeightPerMetre As Double)
            m_Values = Values
            Me.WeightPerMetre = WeightPerMetre
        End Sub
        Public Function GetDSTVValues() As ProfileDSTVValues
            Return m_Values
        End Function
    End Class

    ''' <summary>The host's profile table (HostData/Profiles.txt).</summary>
    Public Class ProfilesManager
        Private Shared m_Table As DataTable
        Public Shared Function GetProfileType(Name As ProfileName) As ProfileType
            If m_Table Is Nothing Then m_Table = DotNetRoots.DatabaseAccess.TextTables.Read(Path.Combine(AppContext.BaseDirectory, "HostData", "Profiles.txt"), "Profiles")
            Dim row As DataRow = m_Table.AsEnumerable().FirstOrDefault(Function(r) CStr(r("Name")) = Name.FullName)
            If row Is Nothing Then Throw New ArgumentException("Unknown profile " & Name.FullName)
            Return New ProfileType(New ProfileDSTVValues With {.DSTVType = CInt(row("DSTVType")), .H1 = row("H1"), .B1 = row("B1"), .W1 = row("W1"), .W2 = row("W2")}, row("Weight"))
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.ConstructionTypes
    Public Enum eObjectsAttribute
        kNone = 0
    End Enum

    Public Enum eUIErrorCodes
        kUINoError = 0
        kNoObjectSelected = 1
        EmptySelection = 1
        kUserCancelled = 2
        Escape = 2
        kUIAborted = 3
        RightMouseClick = 3
    End Enum

    Public Class CreatedObjectInformation
        Public Property CreatedObject As FilerObject
        Public Property JointTransferId As String
        Public Property Attributes As eObjectsAttribute()
    End Class

    Public Interface IUI
        Function SelectObjects(PromptId As Integer, ByRef ErrorCode As eUIErrorCodes) As IEnumerable(Of FilerObject)
        Function AcquirePoint(UseBasePoint As Boolean, BasePoint As Point3d, AllowNone As Boolean, UseDashedLine As Boolean, PromptId As Integer, ByRef ErrorCode As eUIErrorCodes) As Point3d
    End Interface

    Public Interface IFiler
        Sub WriteVersion(Version As Integer)
        Function ReadVersion() As Integer
        Sub WriteItem(Value As Object, Name As String)
        Function ReadItem(Name As String) As Object
    End Interface

    Public Interface IJoint
        ReadOnly Property InputObjects As IEnumerable(Of FilerObject)
        Sub SetInputObjects(Objects As IEnumerable(Of FilerObject), Flags As Integer())
        Sub SetCreatedObjects(Objects As IEnumerable(Of CreatedObjectInformation))
    End Interface

    Public Interface IRuleUIBuilder
        Enum eSheetDimension
            kDimSingle = 0
            mediumDimension = 1
        End Enum
        Enum eSelectorType
            kSingleColumn = 0
            kComboBox = 1
            list = 2
            editlist = 3
        End Enum
        Property SheetPromptId As Integer
        Property FirstPageBitmapIdx As Integer
        Property SheetDimension As eSheetDimension
        Function BuildRulePage(TitleId As Integer, ParentPage As Integer, BitmapId As Integer) As Integer
        Sub AddTextBox(Page As Integer, Label As String, Key As String, ValueType As Type, Unit As DotNetRoots.Units.Unit.eUnitType)
        Sub AddCheckBox(Page As Integer, Label As String, Key As String)
        Sub AddSelector(Page As Integer, SelectorType As eSelectorType, Label As String, Key As String, Values As String())
        Sub AddSelectorCustom(Page As Integer, Label As String, Key As String, TableName As String)
        Sub AddBoltSelector(Page As Integer, Label As String, TypeKey As String, GradeKey As String, DiameterKey As String, SetKey As String)
    End Interface

    Public Interface IRule
        Property JointId As CADLink.Database.ObjectId
        Sub Query(UI As IUI)
        Sub Save(Filer As IFiler)
        Sub Load(Filer As IFiler)
        Sub CreateObjects()
        Sub GetRulePages(Builder As IRuleUIBuilder)
        Function GetTableName() As String
    End Interface

    ''' <summary>The joint the host makes for a rule: its input objects and what its rule made.</summary>
    Public Class Joint
        Inherits FilerObject
        Implements IJoint
        Private m_Inputs As New List(Of FilerObject)
        Public ReadOnly Property InputObjects As IEnumerable(Of FilerObject) Implements IJoint.InputObjects
            Get
                Return m_Inputs
            End Get
        End Property
        Public Sub SetInputObjects(Objects As IEnumerable(Of FilerObject), Flags As Integer()) Implements IJoint.SetInputObjects
            m_Inputs = Objects.ToList()
        End Sub
        ''' <summary>What the rule made last; a new list replaces the old.</summary>
        Public ReadOnly Property CreatedObjects As New List(Of CreatedObjectInformation)
        Public Sub SetCreatedObjects(Objects As IEnumerable(Of CreatedObjectInformation)) Implements IJoint.SetCreatedObjects
            CreatedObjects.Clear()
            CreatedObjects.AddRange(Objects)
        End Sub
    End Class

    ''' <summary>Named values and a version, as the host stores a rule's properties.</summary>
    Public Class Filer
        Implements IFiler
        Public Version As Integer
        Public ReadOnly Items As New Dictionary(Of String, Object)
        Public Sub WriteVersion(Version As Integer) Implements IFiler.WriteVersion
            Me.Version = Version
        End Sub
        Public Function ReadVersion() As Integer Implements IFiler.ReadVersion
            Return Version
        End Function
        Public Sub WriteItem(Value As Object, Name As String) Implements IFiler.WriteItem
            Items(Name) = Value
        End Sub
        Public Function ReadItem(Name As String) As Object Implements IFiler.ReadItem
            Return Items(Name)
        End Function
    End Class

    ''' <summary>Answers the rule's requests from what it was given: the objects picked and the
    ''' points picked in order (Nothing for a cancelled pick).</summary>
    Public Class ScriptedUI
        Implements IUI
        Private ReadOnly m_Selection As List(Of FilerObject)
        Private ReadOnly m_Points As Queue(Of Point3d)
        Public Sub New(Selection As IEnumerable(Of FilerObject), ParamArray Points As Point3d())
            m_Selection = Selection.ToList()
            m_Points = New Queue(Of Point3d)(Points)
        End Sub
        Public Function SelectObjects(PromptId As Integer, ByRef ErrorCode As eUIErrorCodes) As IEnumerable(Of FilerObject) Implements IUI.SelectObjects
            ErrorCode = If(m_Selection.Count = 0, eUIErrorCodes.kNoObjectSelected, eUIErrorCodes.kUINoError)
            Return m_Selection
        End Function
        Public Function AcquirePoint(UseBasePoint As Boolean, BasePoint As Point3d, AllowNone As Boolean, UseDashedLine As Boolean, PromptId As Integer, ByRef ErrorCode As eUIErrorCodes) As Point3d Implements IUI.AcquirePoint
            Dim p As Point3d = If(m_Points.Count > 0, m_Points.Dequeue(), Nothing)
            ErrorCode = If(p Is Nothing, eUIErrorCodes.kUserCancelled, eUIErrorCodes.kUINoError)
            Return p
        End Function
    End Class

    ''' <summary>Records the property pages a rule builds.</summary>
    Public Class RuleUIBuilder
        Implements IRuleUIBuilder
        Public Class Control
            Public Page As Integer
            Public Label, Key, Kind, TableName As String
        End Class
        Public ReadOnly Pages As New List(Of Integer)
        Public ReadOnly Controls As New List(Of Control)
        Public Property SheetPromptId As Integer Implements IRuleUIBuilder.SheetPromptId
        Public Property FirstPageBitmapIdx As Integer Implements IRuleUIBuilder.FirstPageBitmapIdx
        Public Property SheetDimension As IRuleUIBuilder.eSheetDimension Implements IRuleUIBuilder.SheetDimension
        Public Function BuildRulePage(TitleId As Integer, ParentPage As Integer, BitmapId As Integer) As Integer Implements IRuleUIBuilder.BuildRulePage
            Pages.Add(TitleId)
            Return Pages.Count - 1
        End Function
        Private Sub Add(Page As Integer, Label As String, Kind As String, Key As String, Optional TableName As String = Nothing)
            Controls.Add(New Control With {.Page = Page, .Label = Label, .Kind = Kind, .Key = Key, .TableName = TableName})
        End Sub
        Public Sub AddTextBox(Page As Integer, Label As String, Key As String, ValueType As Type, Unit As DotNetRoots.Units.Unit.eUnitType) Implements IRuleUIBuilder.AddTextBox
            Add(Page, Label, "TextBox", Key)
        End Sub
        Public Sub AddCheckBox(Page As Integer, Label As String, Key As String) Implements IRuleUIBuilder.AddCheckBox
            Add(Page, Label, "CheckBox", Key)
        End Sub
        Public Sub AddSelector(Page As Integer, SelectorType As IRuleUIBuilder.eSelectorType, Label As String, Key As String, Values As String()) Implements IRuleUIBuilder.AddSelector
            Add(Page, Label, "Selector", Key)
        End Sub
        Public Sub AddSelectorCustom(Page As Integer, Label As String, Key As String, TableName As String) Implements IRuleUIBuilder.AddSelectorCustom
            Add(Page, Label, "Selector", Key, TableName)
        End Sub
        Public Sub AddBoltSelector(Page As Integer, Label As String, TypeKey As String, GradeKey As String, DiameterKey As String, SetKey As String) Implements IRuleUIBuilder.AddBoltSelector
            For Each k As String In {TypeKey, GradeKey, DiameterKey, SetKey}
                Add(Page, Label, "BoltSelector", k)
            Next
        End Sub
    End Class
End Namespace
