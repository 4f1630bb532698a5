' Extension that folds a byte array, such as a hash, into a shorter one by XOR-ing runs of
' neighbouring bytes. outputSize is given in bits and must be a multiple of 8. The input length
' must divide evenly by the resulting byte count; otherwise a LoggerException_PlainText is thrown.
Imports System.Runtime.CompilerServices

Namespace Crypto.Core

    Friend Module HashOperations

        ''' <summary>Shrinks the hash to a smaller size via simple xor operations</summary>
        ''' <param name="inputValue">Hash</param>
        <Extension()> Friend Function ShrinkArray(ByVal inputValue As Byte(), ByVal outputSize As Integer) As Byte()
            If outputSize Mod 8 = 0 Then
                Dim frameSize As Integer = outputSize / 8
                If inputValue.Length Mod frameSize = 0 Then
                    Dim output(frameSize - 1) As Byte
                    ' Example: a 64-byte SHA-512 hash with outputSize 128 gives frameSize 16 and
                    ' inputStepping 4, so output(i) is the XOR of input bytes 4i to 4i+3.
                    Dim inputStepping As Integer = inputValue.Length / frameSize
                    For i As Integer = 0 To frameSize - 1
                        output(i) = inputValue(i * inputStepping)
                        For x As Integer = 1 To inputStepping - 1
                            output(i) = output(i) Xor inputValue(i * inputStepping + x)
                        Next
                    Next
                    Return output
                Else
                    Throw New ExLogger.LoggerException_PlainText(String.Format("Size of Hash must be an multiple of outputSize. Size of Hash={0}. Size of output={1}.", inputValue.Length, outputSize))
                End If
            Else
                Throw New ExLogger.LoggerException_PlainText(String.Format("OutputSize must be an multiple of 8. Size found: {0}", outputSize))
            End If
        End Function

    End Module

End Namespace
