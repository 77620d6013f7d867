' Pairs a name with an untyped value; both fields default to Nothing.
Namespace Utilidades

  Public Structure Propiedad
    Public Nombre As String
    Public Valor As Object
  End Structure

End Namespace
