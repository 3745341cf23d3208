Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Base de datos nueva y sesión de administrador para las pruebas; acceso a miembros privados.</summary>
Public Module BaseDePrueba

    Public ReadOnly RutaDb As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalnoLin", "JalnoLin.db")

    ''' <summary>Borra la base, la crea con BaseDatos.Inicializar y entra como admin.</summary>
    Public Sub Preparar()
        If File.Exists(RutaDb) Then File.Delete(RutaDb)
        BaseDatos.Inicializar()
        Sesion.UsuarioId = 1
        Sesion.Nombre = "Administrador"
        Sesion.Usuario = "admin"
        Sesion.Rol = "Administrador"
    End Sub

    ''' <summary>Llama a un método (también privado) de obj.</summary>
    Public Function Invocar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        Dim tipo = If(TypeOf obj Is Type, DirectCast(obj, Type), obj.GetType())
        Dim candidatos = tipo.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            Where(Function(m) m.Name = metodo AndAlso m.GetParameters().Length >= args.Length AndAlso
                  m.GetParameters().Skip(args.Length).All(Function(p) p.IsOptional)).ToList()
        Dim elegido = candidatos.FirstOrDefault(Function(m) m.GetParameters().Take(args.Length).Select(Function(p, i) args(i) Is Nothing OrElse p.ParameterType.IsInstanceOfType(args(i)) OrElse (p.ParameterType.IsByRef AndAlso p.ParameterType.GetElementType().IsInstanceOfType(args(i)))).All(Function(b) b))
        If elegido Is Nothing Then Throw New MissingMethodException(tipo.Name, metodo)
        Dim todos = args.Concat(elegido.GetParameters().Skip(args.Length).Select(Function(p) p.DefaultValue)).ToArray()
        Try
            Return elegido.Invoke(If(TypeOf obj Is Type, Nothing, obj), todos)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Lee un campo (también privado) de obj.</summary>
    Public Function Campo(obj As Object, nombre As String) As Object
        Return obj.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(obj)
    End Function

    ''' <summary>
    ''' Cierra automáticamente el próximo cuadro modal (MessageBox o formulario) que se abra mientras corre accion,
    ''' con el resultado dado; devuelve los títulos/textos de lo que cerró.
    ''' </summary>
    Public Function CerrandoDialogos(accion As Action, Optional resultado As DialogResult = DialogResult.OK) As List(Of String)
        Dim vistos As New List(Of String)
        ConTimer(Sub(tmr)
                     For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                         If f.Modal Then
                             vistos.Add(f.Text)
                             f.DialogResult = resultado
                         End If
                     Next
                 End Sub, accion)
        Return vistos
    End Function

    ''' <summary>Corre accion con un timer de 50 ms que llama a alTick: así se atienden los modales que abre.</summary>
    Public Sub ConTimer(alTick As Action(Of Windows.Forms.Timer), accion As Action)
        Dim tmr As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub() alTick(tmr)
        tmr.Start()
        Try
            accion()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
    End Sub

End Module
