' The program keeps shared state (My.Settings, the current language, the stand-in devices):
' tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Reflection on the program's private members, shared by the test classes.</summary>
Friend Module Reflect

    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or
                                                     Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static

    Function Field(Of T)(target As Object, name As String) As T
        Dim type = target.GetType()
        While type IsNot Nothing
            ' A WithEvents field is kept under its name with a leading underscore.
            Dim fi = If(type.GetField(name, Flags), type.GetField("_" & name, Flags))
            If fi IsNot Nothing Then Return DirectCast(fi.GetValue(target), T)
            type = type.BaseType
        End While
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    Function Field(target As Object, name As String) As Object
        Return Field(Of Object)(target, name)
    End Function

    Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Function Run(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

End Module
