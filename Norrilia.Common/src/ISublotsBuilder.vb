#Region " Option Statements "

Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

#End Region ' Option Statements

#Region " Imports Statements "

Imports LORDATIX.CMVR.Common

#End Region ' Imports Statements 

#Region " Sublots "

''' <summary>
''' An interface representing an object that builds a <see cref="Sublots"/>
''' object.
''' </summary>
Public Interface ISublotsBuilder
  ''' <summary>
  ''' The sorted machine data view to use for building the object.
  ''' </summary>
  Property DataView As MachineDataView

  ''' <summary>
  ''' The unit information to use for building the object.
  ''' </summary>
  Property Units As UnitInformation

  ''' <summary>
  ''' Builds a <see cref="Sublots"/> object representing the lots and sublots.
  ''' </summary>
  ''' <returns>
  ''' A <see cref="Sublots"/> object representing the lots and sublots.
  ''' </returns>
  Function Build() As Sublots

End Interface
#End Region ' Sublots 
