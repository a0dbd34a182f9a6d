''' <summary>Users, PINs and rights through classusers, stored in the settings database.</summary>
Public Class UserTests
    <Fact>
    Public Sub RightsPinsAndLockout()
        StartProgram()
        ' The operator may zero but not change the setup.
        Assert.NotEqual(0, users.member(USER_OPERATOR).rights And classusers.enumrights.zero)
        Assert.Equal(0, users.member(USER_OPERATOR).rights And classusers.enumrights.setup)
        Dim pin As String = users.member(USER_OPERATOR).pin
        ' The operator's own PIN with an extra digit must be refused while the PIN itself is
        ' accepted.
        Assert.Equal(classusers.pinresults.refused, users.checkpin(USER_OPERATOR, pin & "9"))
        Assert.Equal(classusers.pinresults.accepted, users.checkpin(USER_OPERATOR, pin))
        ' With lockout on, three wrong PINs lock the user out, even with the right PIN after.
        Dim keep As Byte = users.userlockout
        Try
            ' With lockout on, the three wrong PINs make even the right PIN come back as locked
            ' out.
            users.userlockout = 1
            For i As Integer = 1 To 3
                Assert.Equal(classusers.pinresults.refused, users.checkpin(USER_OPERATOR, "x"))
            Next
            Assert.Equal(classusers.pinresults.lockedout, users.checkpin(USER_OPERATOR, pin))
        Finally
            ' Lockout and the operator's failedlogin count are put back so later tests can still
            ' log in as operator.
            users.userlockout = keep
            users.member(USER_OPERATOR).failedlogin = 0
        End Try
    End Sub

    <Fact>
    Public Sub UserSurvivesReloadAndLevelChangeResetsDefaultPins()
        StartProgram()
        Dim bob As New classusers.classmember
        bob.name = "bob"
        bob.actualname = "Bob Smith"
        bob.pin = "456"
        ' bob is saved through add and read back by a separate classusers instance, so the checks
        ' prove the database copy.
        bob.rights = classusers.enumrights.changeprod
        users.add(bob)
        Dim reloaded As New classusers
        reloaded.loadfromdatabase()
        Dim i As Integer = reloaded.finduser("bob")
        ' Added users come after the first five entries.
        Assert.True(i >= 5)
        Assert.Equal("Bob Smith", reloaded.member(i).actualname)
        Assert.Equal(classusers.pinresults.accepted, reloaded.checkpin(i, "456"))

        ' Medium protection needs 4-digit PINs: the default PINs are reset and added users go.
        Try
            users.protectionlevel = classusers.protectionlevels.med
            ' The level's PIN length and default PINs are applied, then saved so a fresh load sees
            ' them.
            users.setpresetprotectionlevel()
            users.savesettingtodatabase()
            reloaded = New classusers
            reloaded.loadfromdatabase()
            Assert.Equal(4, CInt(reloaded.pinlength))
            Assert.Equal("0000", reloaded.member(USER_ADMIN).pin)
            Assert.Equal("0355", reloaded.member(USER_CALIB).pin)
            Assert.Equal("0123", reloaded.member(USER_OPERATOR).pin)
            ' finduser gives 0 for bob, since added users are removed at this level.
            Assert.Equal(0, reloaded.finduser("bob"))
        Finally
            ' Going back to low restores the default PINs, which the final check on the operator's
            ' 123 confirms.
            users.protectionlevel = classusers.protectionlevels.low
            users.setpresetprotectionlevel()
            users.savesettingtodatabase()
        End Try
        Assert.Equal("123", users.member(USER_OPERATOR).pin)
    End Sub
End Class
