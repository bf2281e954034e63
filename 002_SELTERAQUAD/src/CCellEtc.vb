Option Strict Off
Option Explicit On

''' <summary>
''' Each subclass overrides only the getter for its own type. Every other getter throws, so callers
''' must know which kind of cell they hold.
''' </summary>
Public MustInherit Class CCell

   ''' <summary>
   ''' Protected plus MustInherit means a cell exists only as one of the four subclasses below, each
   ''' fixing its type at construction.
   ''' </summary>
   Protected Sub New()

   End Sub

   Public Overridable ReadOnly Property CurrentStringValue() As String
      Get
         ' All four getters throw the base Exception with the same message, so a caller cannot
         ' tell from it which type was asked for or which type the cell holds.
         Throw New Exception("This property cannot be used for this member.")
      End Get
   End Property

   Public Overridable ReadOnly Property CurrentDoubleValue() As Double
      Get
         Throw New Exception("This property cannot be used for this member.")
      End Get
   End Property

   Public Overridable ReadOnly Property CurrentIntegerValue() As Integer
      Get
         Throw New Exception("This property cannot be used for this member.")
      End Get
   End Property

   Public Overridable ReadOnly Property CurrentDateValue() As Date
      Get
         Throw New Exception("This property cannot be used for this member.")
      End Get
   End Property

End Class

Public Class CStringCell
   Inherits CCell

   ''' <summary>
   ''' Set only by the constructor and never changed afterwards, so a cell's value is fixed for its
   ''' lifetime.
   ''' </summary>
   Private mValue As String

   ''' <summary>
   ''' Friend constructors mean cells are created only inside this assembly.
   ''' </summary>
   Friend Sub New(ByVal value As String)
      ' No check is made, so a Nothing argument is stored and CurrentStringValue then returns
      ' Nothing.
      mValue = value
   End Sub

   Public Overrides ReadOnly Property CurrentStringValue() As String
      Get
         Return mValue
      End Get
   End Property

End Class

Public Class CDoubleCell
   Inherits CCell

   Private mValue As Double

   Friend Sub New(ByVal value As Double)
      mValue = value
   End Sub

   Public Overrides ReadOnly Property CurrentDoubleValue() As Double
      Get
         Return mValue
      End Get
   End Property

End Class

Public Class CIntegerCell
   Inherits CCell

   Private mValue As Integer

   ''' <summary>
   ''' Integer and Double cells are separate types, so reading CurrentDoubleValue on an integer cell
   ''' throws rather than widening.
   ''' </summary>
   Friend Sub New(ByVal value As Integer)
      mValue = value
   End Sub

   Public Overrides ReadOnly Property CurrentIntegerValue() As Integer
      Get
         Return mValue
      End Get
   End Property

End Class

Public Class CDateCell
   Inherits CCell

   Private mValue As Date

   Friend Sub New(ByVal value As Date)
      ' The date is stored as given, with its time part and Kind unchanged.
      mValue = value
   End Sub

   Public Overrides ReadOnly Property CurrentDateValue() As Date
      Get
         Return mValue
      End Get
   End Property

End Class
