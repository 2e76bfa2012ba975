Imports System.IO
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

Public Class PagesAndDefaultsTests
    <Fact>
    Public Sub EveryPageKeyIsASavedValueAndEverySelectorTableExists()
        ' Both rules are placed on RunWithTurn, which has a second segment, so keys such as
        ' Seg_1_HRPostType are expected on the pages.
        For Each rule As IRule In New IRule() {Placed(Of Norvolio_OneRun)(),
                                                Placed(Of Norvolio_Paneled)()}
            Dim saved As New Filer
            rule.Save(saved)
            Dim pages As New RuleUIBuilder
            rule.GetRulePages(pages)
            Assert.Contains(pages.Controls, Function(c) c.Key = "Seg_1_HRPostType")
            ' Every control's key must be among the saved keys, so each value shown on a page is
            ' one that Save writes.
            Assert.All(pages.Controls, Sub(c) Assert.True(saved.Items.ContainsKey(c.Key), c.Key))
            ' Only controls with a table name are checked, and each of those tables must exist.
            Assert.All(pages.Controls.Where(Function(c) c.TableName IsNot Nothing), Sub(c) Assert.True(AstorRules.Instance.TableExist(c.TableName), c.TableName))
            ' No control may have an empty label.
            Assert.All(pages.Controls, Sub(c) Assert.NotEqual("", c.Label))
        Next
    End Sub

    ''' <summary>Runs Action with the rule table out of reach.</summary>
    Private Shared Sub WithoutTable(Name As String, Action As Action)
        ' The rule table is the file named after the rule, with a .txt extension, in the Data
        ' folder next to the test binaries.
        Dim file As String = Path.Combine(AppContext.BaseDirectory, "Data", Name & ".txt")
        IO.File.Move(file, file & ".off")
        Try
            ' The Finally block renames the file back even if Action throws, so later tests still
            ' find the table.
            Action()
        Finally
            IO.File.Move(file & ".off", file)
        End Try
    End Sub

    <Fact>
    Public Sub DefaultsComeFromTheDefaultRowElseTheBuiltInValues()
        Dim oneRun = Placed(Of Norvolio_OneRun)()
        ' These values come from the table's default row.
        Assert.Equal(1800, oneRun.m_dMaxSpacing)
        Assert.Equal(150, oneRun.m_dOffsetStart)
        Assert.Equal(16, oneRun.m_dBoltDiam)
        WithoutTable("RULE_Norvolio_Handrail", Sub()
                                                   ' A fresh placement re-reads the defaults, and with
                                                   ' the table gone it falls back to the built-in
                                                   ' values.
                                                   Dim builtIn = Placed(Of Norvolio_OneRun)()
                                                   Assert.Equal(2000, builtIn.m_dMaxSpacing)
                                                   Assert.Equal(300, builtIn.m_dOffsetStart)
                                                   Assert.Equal(20, builtIn.m_dBoltDiam)
                                                   Assert.Equal("AS 1111", builtIn.m_sBoltTypeKP)
                                               End Sub)

        Assert.Equal(400, Placed(Of Norvolio_Paneled)().m_dCornerTol)
        ' The paneled rule reads its own table, so only that file is hidden here.
        WithoutTable("RULE_Norvolio_Handrail_P", Sub() Assert.Equal(300, Placed(Of Norvolio_Paneled)().m_dCornerTol))
    End Sub
End Class
