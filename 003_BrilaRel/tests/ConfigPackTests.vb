' Checks that ABFunctions.ConfigPack and ConfigUnPack return the payload only for the same A,B
' string and instance ID. A different instance, different credentials or one changed byte makes
' unpacking throw a CryptographicException.
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

Public Class ConfigPackTests
    <Fact>
    Public Sub UnPacksWhatThePairPackedAndRefusesAnotherPairOrChangedBytes()
        Dim ab As String = ABFunctions.ComputeABAsString("operator", "encrypted-pw")
        Dim payload As Byte() = Encoding.UTF8.GetBytes("tag names")
        Dim packed As Byte() = ABFunctions.ConfigPack(ab, "instance-1", payload)

        Assert.Equal(payload, ABFunctions.ConfigUnPack(ab, "instance-1", packed))
        Assert.ThrowsAny(Of CryptographicException)(Function() ABFunctions.ConfigUnPack(ab, "instance-2", packed))
        Assert.ThrowsAny(Of CryptographicException)(Function() ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString("operator", "other"), "instance-1", packed))
        ' XOR with 1 flips only the lowest bit of the last packed byte, and ConfigUnPack must
        ' still reject it.
        packed(packed.Length - 1) = packed(packed.Length - 1) Xor CByte(1)
        Assert.ThrowsAny(Of CryptographicException)(Function() ABFunctions.ConfigUnPack(ab, "instance-1", packed))
    End Sub
End Class
