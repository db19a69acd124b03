' Working replacement of tsl5's DescripcionValor (value/description pairs for combos, built from
' enums), written from its callers in VelreRex.
Imports System.ComponentModel

Namespace tsl5

    Public Class DescripcionValor
        Public Property Valor As Integer
        Public Property Descripcion As String
        ' The value and the description as ucRegistroEnt's stamp position combo takes and shows them.
        Public ReadOnly Property idValor As Integer
            Get
                Return Valor
            End Get
        End Property
        Public ReadOnly Property DescripcionMayusculas As String
            Get
                Return Descripcion?.ToUpper
            End Get
        End Property

        ''' <summary>
        ''' One pair per value of the enum, in value order; the description is the Description
        ''' attribute of the first member with that value, else its name. With ValoresIncluidos,
        ''' only those values.
        ''' </summary>
        Public Shared Function EnumADescripcionValor(TipoEnum As Type, Optional ValoresIncluidos As IEnumerable(Of Integer) = Nothing) As List(Of DescripcionValor)
            Return (From c In TipoEnum.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    Let v = Convert.ToInt32(c.GetValue(Nothing))
                    Where ValoresIncluidos Is Nothing OrElse ValoresIncluidos.Contains(v)
                    Order By v
                    Group By v Into g = Group
                    Select New DescripcionValor With {.Valor = v, .Descripcion = TextoDe(g.First.c)}).ToList
        End Function

        ''' <summary>As EnumADescripcionValor, with the value before the description: "3 - Nombre".</summary>
        Public Shared Function EnumADescripcionValorAmpliado(TipoEnum As Type, Optional ValoresIncluidos As IEnumerable(Of Integer) = Nothing) As List(Of DescripcionValor)
            Dim l = EnumADescripcionValor(TipoEnum, ValoresIncluidos)
            l.ForEach(Sub(x) x.Descripcion = x.Valor.ToString & " - " & x.Descripcion)
            Return l
        End Function

        Private Shared Function TextoDe(Campo As Reflection.FieldInfo) As String
            Dim a = CType(Attribute.GetCustomAttribute(Campo, GetType(DescriptionAttribute)), DescriptionAttribute)
            Return If(a IsNot Nothing, a.Description, Campo.Name)
        End Function

        Public Overrides Function ToString() As String
            Return Descripcion
        End Function
    End Class

End Namespace
