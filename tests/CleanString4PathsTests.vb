''' <summary>
''' Checks that CleanString4Paths turns each of 26 path and form characters into one underscore,
''' while letters, digits, hyphens, braces, brackets, spaces and line breaks pass unchanged.
''' </summary>
Public Class CleanString4PathsTests

    <Fact>
    Public Sub TurnsPathAndFormCharactersIntoUnderscoresAndLeavesTheRest()
        Assert.Equal(New String("_"c, 26), getInfo.Module1.CleanString4Paths("\/:~`!@#$%^&*()=+|';?>.<,"""))
        Assert.Equal("Core_TM_ i7 _ 3_00GHz", getInfo.Module1.CleanString4Paths("Core(TM) i7 @ 3.00GHz"))
        Dim leftAlone = "Intel-Core_i7 {}[]" & vbCrLf & "AMD 7950X"
        Assert.Equal(leftAlone, getInfo.Module1.CleanString4Paths(leftAlone))
    End Sub

End Class
