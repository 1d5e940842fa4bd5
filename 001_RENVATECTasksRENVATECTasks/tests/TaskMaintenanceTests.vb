''' <summary>Closing old weeks and purging the polled data of closed weeks.</summary>
Public Class TaskMaintenanceTests
    ''' <summary>
    ''' Each instance writes its Core.xml and logs into its own folder.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()

    ''' <summary>
    ''' The Set children tie form fields to setting names; weeksAgo is a string so a non-number can
    ''' be passed.
    ''' </summary>
    Private Function Maintenance(ByVal weeksAgo As String) As XElement
        Dim element = TaskElement("TaskMaintenance", "Maintenance", "Maintenance" & Guid.NewGuid().ToString("N"), Folder, Folder, "False")
        element.Add(New XElement("Set", New XAttribute("Field", "chkAutoCloseWeeks"), New XAttribute("Setting", "AutoCloseWeeks")),
                    New XElement("Set", New XAttribute("Field", "txtAutoCloseWeeksAgo"), New XAttribute("Setting", "WeeksAgo")),
                    New XElement("Set", New XAttribute("Field", "chkAutoDeletePolledData"), New XAttribute("Setting", "AutoDeletePolledData")),
                    New XElement("Set", New XAttribute("Field", "txtDeletePolledDataWeeksAgo"), New XAttribute("Setting", "WeeksToLeave")),
                    New XElement("Set", New XAttribute("Field", "txtDeletePolledData_MaxRecords"), New XAttribute("Setting", "MaxRecords")))
        ' Old polled data is deleted when older than 2 weeks, up to 1000 records.
        UseSettings("AutoStartMaintenance", "True", "AutoCloseWeeks", "True", "WeeksAgo", weeksAgo, "AutoDeletePolledData", "True", "WeeksToLeave", "2", "MaxRecords", "1000")
        Return element
    End Function

    <Fact>
    Public Sub ClosesOldWeeksThenDeletesTheirOldPolledData()
        Dim entity = New Random().Next(100000, 900000)
        ' This week ended 9 weeks ago, past the 6 weeks given to Maintenance below.
        Dim oldWeek = CInt(Scalar("INSERT INTO tbWeek (EntityID, StartDate, EndDate) VALUES (@p0, now() - interval '10 weeks', now() - interval '9 weeks') RETURNING WeekID", entity))
        ' This week ended 2 weeks ago, within the 6 weeks, so it stays open.
        Dim openWeek = CInt(Scalar("INSERT INTO tbWeek (EntityID, StartDate, EndDate) VALUES (@p0, now() - interval '3 weeks', now() - interval '2 weeks') RETURNING WeekID", entity))
        ' The 66-day row is about 9.4 weeks old; the 18-day row falls inside the open week's
        ' 21-to-14-day span.
        Scalar("INSERT INTO tbPolledData (EntityID, TransactionDate) VALUES (@p0, now() - interval '66 days'), (@p0, now() - interval '18 days')", entity)
        Dim task = Maintenance("6")
        ' The first Arg of the element is the task name.
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", task.Elements("Arg").First().Value)

        Assert.Equal(0, RunServerManager(Folder, task))

        Assert.Equal(True, Scalar("SELECT Closed FROM tbWeek WHERE WeekID = @p0", oldWeek))
        Assert.Equal(False, Scalar("SELECT Closed FROM tbWeek WHERE WeekID = @p0", openWeek))
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbPolledData WHERE EntityID = @p0", entity)))
        ' The surviving row is the 18-day one: it is older than 2 weeks, but its week was not
        ' closed.
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM tbPolledData WHERE EntityID = @p0 AND TransactionDate > now() - interval '20 days'", entity)))
    End Sub

    <Fact>
    Public Sub AWeeksSettingThatIsNoNumberIsAudited()
        ' "six" cannot be read as a number of weeks.
        Dim task = Maintenance("six")
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", task.Elements("Arg").First().Value)
        ' Counted before the run so only the new audit row is measured.
        Dim before = CInt(Scalar("SELECT count(*) FROM tbAuditLog WHERE Title = 'Auto Close Week'"))

        Assert.Equal(0, RunServerManager(Folder, task))

        Assert.Equal(before + 1, CInt(Scalar("SELECT count(*) FROM tbAuditLog WHERE Title = 'Auto Close Week'")))
    End Sub
End Class
