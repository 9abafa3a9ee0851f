Namespace Grasshopper.Kernel
''' <summary>
''' Wraps a value so it can be edited as text. A literal from ToString is meant to be accepted by
''' FromString again. UserString belongs to the proxy alone and is not shared with the wrapped
''' instance.
''' </summary>
Public Interface IEH_ValueProxy

  ''' <summary>
  ''' Gets the type of wrapped instance.  
  ''' Highly recommended to implement this with a resonable answer!
  ''' Don't just return System.Object!
  ''' </summary>
  ReadOnly Property ProxyType() As System.Type

  ''' <summary>
  ''' Gets a simple string name for the object.
  ''' </summary>
  ReadOnly Property ProxyName() As String

  ''' <summary>
  ''' Gets a reference to the wrapped instance.
  ''' </summary>
  ReadOnly Property ProxyValue() As Object

  ''' <summary>
  ''' Gets or sets the user-readable string (not shared with proxy instance!)
  ''' </summary>
  Property UserString() As String

  ''' <summary>
  ''' Gets a value indicating whether or not the user is allowed to edit
  ''' the UserString field.
  ''' </summary>
  ReadOnly Property IsParsable() As Boolean

  ''' <summary>
  ''' Gets a value indicating whether or not the proxy currently holds
  ''' a valid proxy instance.
  ''' </summary>
  ReadOnly Property IsValid() As Boolean

  ''' <summary>
  ''' Returns a string literal that the mutator can later transform back into a value.
  ''' </summary>
  ''' <returns>An unformatted string literal.</returns>
  Function ToString() As String

  ''' <summary>
  ''' Tries to compute a proxy instance from a string literal.
  ''' </summary>
  ''' <param name="in">String literal.</param>
  ''' <returns>True on a valid literal.</returns>
  Function FromString(ByVal [in] As String) As Boolean

  ''' <summary>
  ''' Validates and sanitizes a string in any way you wish.
  ''' </summary>
  ''' <param name="in">Unformatted string.</param>
  ''' <returns>Formatted string.</returns>
  Function MutateString(ByVal [in] As String) As String

  ''' <summary>
  ''' Duplicate returns a proxy typed as IEH_ValueProxy.
  ''' </summary>
  Function Duplicate() As IEH_ValueProxy

End Interface
End Namespace
