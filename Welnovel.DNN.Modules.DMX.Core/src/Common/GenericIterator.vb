' Turns a single MoveNext-style delegate into an object that is both IEnumerable(Of T) and its own
' IEnumerator(Of T), so the delegate can drive a For Each. Each MoveNext calls the delegate, which
' writes the next item into _Current through its ByRef argument and returns False to end
' iteration; Reset throws.
Imports System.Collections.Generic
Imports System.Threading

Namespace Common

Public Class GenericIterator(Of T)
    Implements IEnumerable(Of T), IEnumerator(Of T)

#Region " Public Types "

    Public Delegate Function MoveNextFunc(ByRef nextItem As T) As Boolean

#End Region

#Region "Members"

    Private _Current As T
    Private _func As MoveNextFunc

#End Region

#Region " Public Methods "

    Public Sub New(ByVal func As MoveNextFunc)
        Me._func = func
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Return Me._func(Me._Current)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Static enumeratorCount As Integer
        ' The Static counter is kept per instance: the first GetEnumerator call returns this
        ' object, Interlocked lets only one of two racing callers get it, and later calls get a
        ' fresh iterator sharing the same delegate.
        If enumeratorCount = 0 AndAlso Interlocked.Increment(enumeratorCount) = 1 Then
            Return Me
        Else
            Return New GenericIterator(Of T)(Me._func)
        End If
    End Function

    Public ReadOnly Property Current() As T Implements IEnumerator(Of T).Current
        Get
            Return Me._Current
        End Get
    End Property

    Public Overridable Sub Reset() Implements IEnumerator.Reset
        Throw New NotImplementedException("Iterator cannot be reset")
    End Sub

    Private Function NonGenericGetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator()
    End Function

    Private ReadOnly Property ICurrent() As Object Implements IEnumerator.Current
        Get
            Return Me.Current
        End Get
    End Property
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region

End Class

End Namespace
