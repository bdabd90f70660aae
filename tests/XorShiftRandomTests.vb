Imports Xunit

Public Class XorShiftRandomTests
    <Fact>
    Public Sub EqualSeedsGiveEqualSequences()
        ' Equal seeds, a negative one included, must give the same values.
        Dim first As New Core.LicenseProvider2.XorShiftRandom(-1)
        Dim second As New Core.LicenseProvider2.XorShiftRandom(-1)
        Assert.Equal(first.NextUInt(), second.NextUInt())
        Assert.Equal(first.NextDouble(), second.NextDouble())
        Assert.Equal(first.NextIntRange(10, 20), second.NextIntRange(10, 20))
        ' Different seeds give different first words.
        Assert.NotEqual(New Core.LicenseProvider2.XorShiftRandom(1).NextUInt(), New Core.LicenseProvider2.XorShiftRandom(2).NextUInt())
    End Sub

    <Fact>
    Public Sub BoundsHoldAndBadBoundsThrow()
        Dim generator As New Core.LicenseProvider2.XorShiftRandom(5)
        For index As Integer = 1 To 200
            ' Upper bounds are exclusive: NextIntMax(10) stays in 0 to 9 and NextIntRange(10, 20)
            ' in 10 to 19; NextDouble stays below 1 and NextInt is never negative.
            Assert.InRange(generator.NextIntMax(10), 0, 9)
            Assert.InRange(generator.NextIntRange(10, 20), 10, 19)
            Assert.InRange(generator.NextDouble(), 0.0, 0.9999999999)
            Assert.InRange(generator.NextInt(), 0, Integer.MaxValue)
        Next
        ' A zero maximum and equal bounds both give their only value.
        Assert.Equal(0, generator.NextIntMax(0))
        Assert.Equal(4, generator.NextIntRange(4, 4))
        ' A negative maximum or a lower bound above the upper throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() generator.NextIntMax(-1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() generator.NextIntRange(5, 4))
    End Sub

    <Fact>
    Public Sub NextBytesFillsFourBytesAWordAndDropsTheTailsRest()
        Dim bytes(4) As Byte
        Dim generator As New Core.LicenseProvider2.XorShiftRandom(9)
        generator.NextBytes(bytes)
        Dim words As New Core.LicenseProvider2.XorShiftRandom(9)
        Dim word As UInt32 = words.NextUInt()
        ' Five bytes take two words: the first four bytes are one word in BitConverter order, the
        ' fifth is the next word's low byte.
        Assert.Equal(BitConverter.GetBytes(word), bytes.Take(4).ToArray())
        Assert.Equal(CByte(words.NextUInt() And 255UI), bytes(4))
        ' The second word's other three bytes are dropped, so both generators go on with the third
        ' word.
        Assert.Equal(words.NextUInt(), generator.NextUInt())
    End Sub

    <Fact>
    Public Sub NextBoolReadsOneWordFromItsLowestBit()
        Dim generator As New Core.LicenseProvider2.XorShiftRandom(11)
        Dim words As New Core.LicenseProvider2.XorShiftRandom(11)
        For Each word As UInt32 In New UInt32() {words.NextUInt(), words.NextUInt()}
            For bit As Integer = 0 To 31
                ' Each word serves 32 calls, lowest bit first.
                Assert.Equal(((word >> bit) And 1UI) = 1UI, generator.NextBool())
            Next
        Next
    End Sub
End Class
