' Byte specialization of memblock, with constructors that copy from a byte array, a slice of one,
' or another bytes. CloneImpl is overridden so that Clone returns a bytes rather than a plain
' memblock.
Option Explicit On
Option Strict On
Imports System.Convert
Imports System.Array
Imports base
Imports System.Math

'!
'! 目标：字节数组。
'!
Partial Public Class bytes
    Inherits memblock(Of Byte)
    Implements ICloneable
    Implements IComparable

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByRef value As Byte())
        MyBase.New(value)
    End Sub

    Public Sub New(ByRef value() As Byte, index As Integer, length As Integer)
        MyBase.New(value, index, length)
    End Sub

    Public Sub New(ByRef value As bytes)
        MyBase.New(CType(value, memblock(Of Byte)))
    End Sub

    Protected Friend Overrides Function CloneImpl() As Object
        Return New bytes(Me)
    End Function
End Class
