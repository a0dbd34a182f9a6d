''' <summary>
''' The setup screens change settings through their own row handlers (reached here through a
''' derived class, as a touch on a row's arrows reaches them), save them, and the values come back
''' from the database.
''' </summary>
Public Class SetupTests
    ''' <summary>
    ''' The subclass lets the test call the screen's own row builder and arrow handler, and the page
    ''' field chooses which rows SetupMenuItems builds.
    ''' </summary>
    Private Class methoditem
        Inherits frmMenuSetupMethodItem
        Public Sub rows()
            SetupMenuItems(True)
        End Sub
        Public Sub arrow(ByVal name As String, ByVal right As Boolean)
            ' MenuLeftRight gets only the row name, so the direction goes through the shared
            ' menus.action, which has to be set before the call.
            menus.action = If(right, classmenu.menuaction.right, classmenu.menuaction.left)
            MenuLeftRight(name)
        End Sub
    End Class

    Private Class recording
        Inherits frmMenuSetupRecording
        Public Sub arrow(ByVal name As String)
            ' Rows are built first so the named row exists in the shared menu when the arrow
            ' handler looks it up.
            SetupMenuItems(True)
            menus.action = classmenu.menuaction.right
            MenuLeftRight(name)
        End Sub
        Public Sub close()
            ' The test relies on closing to write the changed settings, because it checks them
            ' afterwards by reloading from the database.
            MenuClosing()
        End Sub
    End Class

    <Fact>
    Public Sub MethodEditedThroughMethodtoeditSurvivesReload()
        StartProgram()
        Dim m As New classmethods.classmethod
        ' Copying the first method gives every field a usable value; the unique name and a single
        ' 1-to-5 reading limit make it identifiable and checkable.
        methods.copycontents(methods.items(0), m)
        m.name = "setuptest"
        m.limits.items.Clear()
        m.limits.items.Add(New classmethods.classmethod.classlimits.classlimititem With {.parameter = classmethods.classmethod.classlimits.parameters.reading, .lower = 1, .upper = 5})
        methods.add(m)
        Dim idx As Integer = methods.findindex("setuptest")
        ' The setup screen edits the global methodtoedit, not the list entry, so the stored method
        ' is copied into it first.
        methods.copycontents(methods.items(idx), methodtoedit)
        Using f As New methoditem
            f.page = 1
            f.rows()
            Assert.Equal(7, menus.count)
            f.arrow(lang.names(235), True)       ' scans 1 -> 2
            f.arrow(lang.names(745), True)       ' temperature resolution toggles
            ' Each page change needs rows() again, since an arrow finds its row by name only among
            ' the rows currently built.
            f.page = 5
            f.rows()
            f.arrow(lang.names(758), False)      ' range 3 -> 2
            f.page = 2
            f.rows()
            f.arrow(lang.names(749), True)       ' stability none -> delay
        End Using
        ' Resolution only toggles, so its new value is read back here rather than predicted.
        Dim resoltemp As Integer = methodtoedit.resoltemp
        methodtoedit.comment = "edited"
        ' The arrows must have made methodtoedit differ from the stored entry before edit writes
        ' it back over index idx.
        Assert.True(methodtoedit.different(methods.items(idx), False))
        methods.edit(methodtoedit, idx)
        Assert.Equal("edited", methods.items(idx).comment)
        ' After the reload the list comes from the database, so the index is looked up again by
        ' name.
        methods.loadfromdatabase()
        Dim saved As classmethods.classmethod = methods.items(methods.findindex("setuptest"))
        Assert.Equal(2, saved.scans)
        Assert.Equal(resoltemp, saved.resoltemp)
        Assert.Equal(2, saved.range)
        Assert.Equal(classmethods.classmethod.classstability.STABDELAY, saved.stability.mode)
        ' The limits were set before add and never touched on screen, so they show that edit kept
        ' them.
        Assert.Equal(1.0F, saved.limits.items(0).lower)
        Assert.Equal(5.0F, saved.limits.items(0).upper)
        methods.remove("setuptest")
    End Sub

    <Fact>
    Public Sub RecordingSettingChangedIsSavedAndReloaded()
        StartProgram()
        Dim mode As Integer = config.record.mode
        Using f As New recording
            f.arrow(lang.names(722))             ' mode one step on
            f.arrow(lang.names(725))             ' record after read toggles
            f.close()
        End Using
        Dim afterread As Integer = config.record.recordafterread
        ' Other values are put in memory so the asserts can pass only if loadfromdatabase brings
        ' back the saved ones.
        config.record.mode = 0
        config.record.recordafterread = 9
        config.loadfromdatabase()
        Assert.Equal(mode + 1, CInt(config.record.mode))
        Assert.Equal(afterread, CInt(config.record.recordafterread))
        config.record.mode = mode
        ' Record after read was toggled once, so saving its opposite puts back the value from
        ' before the test.
        config.record.recordafterread = If(afterread = 0, 1, 0)
        config.record.save()
    End Sub
End Class
