' Loads a set of screen checks from an XML node, builds a Capture-backed check item for each one,
' and evaluates the checks on request. Initialize first clears and stops any earlier state. It
' then reads the root interval and interlace and builds a ScreenCheck from each ScreenCheck
' element and a CheckItem from each of its CheckItem children. Each item gets the root interval
' and interlace and its parent's detect thresholds. StartProcess starts the items' captures only
' after a successful Initialize. Each item's Result is updated from its Capture's EventUpdated,
' and Check(code) combines the Results of matching checks.
Imports AllaNo
Imports System.Xml

Public Class ScreenCheckInfo

	''' <summary>
	''' Set True only when Initialize finishes without an exception; a missing required attribute or
	''' a failed conversion leaves it False, and StartProcess then does nothing.
	''' </summary>
	Private pv_Initialized As Boolean
	Public Property Initialized() As Boolean
		Get
			Return pv_Initialized
		End Get
		Private Set(ByVal value As Boolean)
			pv_Initialized = value
		End Set
	End Property

	Private pv_ScreenCheckList As New List(Of ScreenCheck)
	Private pv_Interval As Integer
	Public Property Interval() As Integer
		Get
			Return pv_Interval
		End Get
		Set(ByVal value As Integer)
			pv_Interval = value
		End Set
	End Property

	''' <summary>
	''' Stays 0 when the attribute is absent; each CheckItem maps 0 to Capture.Interlace False and
	''' any other value to True.
	''' </summary>
	Private pv_Interlace As Byte
	Public Property Interlace() As Byte
		Get
			Return pv_Interlace
		End Get
		Set(ByVal value As Byte)
			pv_Interlace = value
		End Set
	End Property

	Private pv_XmlNode As XmlNode

	Public Property ScreenCheckList() As List(Of ScreenCheck)
		Get
			Return pv_ScreenCheckList
		End Get
		Set(ByVal value As List(Of ScreenCheck))
			pv_ScreenCheckList = value
		End Set
	End Property

	Sub Initialize(ByVal argXmlNode As XmlNode)
		Dim xnScreenCheckChild As XmlNode
		Try

			' Stops the captures of items from a previous load before the list is emptied, so
			' dropped items do not keep updating.
			Clear()
			With argXmlNode

				' Required: a missing attribute gives Nothing and the .Value access throws, as
				' does a non-numeric string, so the outer Catch sets Initialized False.
				Me.Interval = .Attributes("interval").Value

				Try
					' Optional: a missing attribute or a value outside Byte range, such as "300",
					' falls back to 0.
					Me.Interlace = .Attributes("interlace").Value
				Catch ex As Exception
					Me.Interlace = 0
				End Try

				' Only elements named ScreenCheck are used; other child nodes, including comments
				' and whitespace, are skipped.
				For Each xnScreenCheck As XmlNode In .ChildNodes
					Select Case xnScreenCheck.Name
						Case "ScreenCheck"
							Dim newScCheck As New ScreenCheck
							With newScCheck
								.Name = xnScreenCheck.Attributes("name").Value
								.Code = xnScreenCheck.Attributes("code").Value
								.TrueDetect = xnScreenCheck.Attributes("true-detect").Value
								.FalseDetect = xnScreenCheck.Attributes("false-detect").Value
							End With
							' Added before its items are read, so if a later item attribute fails,
							' this partly built check stays in the list while Initialized ends
							' False.
							Me.ScreenCheckList.Add(newScCheck)

							For Each xnScreenCheckChild In xnScreenCheck.ChildNodes
								Select Case xnScreenCheckChild.Name
									Case "CheckItem"
										Dim newCheckItem As New ScreenCheck.CheckItem
										With newCheckItem
											.Name = xnScreenCheckChild.Attributes("name").Value
											.Range = xnScreenCheckChild.Attributes("range").Value
											.Color = xnScreenCheckChild.Attributes("color").Value

											.RemLimit = xnScreenCheckChild.Attributes("rem-limit").Value
											.Opposition = xnScreenCheckChild.Attributes("opposition").Value
											' Items take the root-level interval and interlace; a
											' ScreenCheck element has no override for them.
											.Interval = Me.Interval
											.Interlace = Me.Interlace

											' セットした値に継承
											.TrueDetect = newScCheck.TrueDetect
											.FalseDetect = newScCheck.FalseDetect

										End With
										' AddCheckItem initializes the item from its properties,
										' so every property must be set before this call.
										newScCheck.AddCheckItem(newCheckItem)
									Case Else
										' なにもしない
								End Select
							Next

						Case Else
							' なにもしない
					End Select
				Next

			End With
			Me.Initialized = True
		Catch ex As Exception
			Me.Initialized = False
		End Try
	End Sub

	Sub Clear()
		Me.StopProcess()
		Me.ScreenCheckList.Clear()
	End Sub

	Sub StartProcess()
		If Me.Initialized Then
			For i As Integer = 0 To Me.ScreenCheckList.Count - 1
				With Me.ScreenCheckList(i)
					For j As Integer = 0 To .CheckItems.Count - 1
						With .CheckItems(j)
							.Start()
						End With
					Next
				End With
			Next
		End If
	End Sub

	Sub StopProcess()
		' Runs regardless of Initialized, so Clear can stop items left by a failed load.
		For i As Integer = 0 To Me.ScreenCheckList.Count - 1
			With Me.ScreenCheckList(i)
				For j As Integer = 0 To .CheckItems.Count - 1
					With .CheckItems(j)
						.StopProcess()
					End With
				Next
			End With
		Next
	End Sub

	''' <summary>
	''' Every ScreenCheck with a matching code is evaluated, but the last match wins. For example,
	''' two "A" checks giving True then False return False; no match returns False.
	''' </summary>
	Function Check(ByVal argCode As String) As Boolean
		Check = False
		For i As Integer = 0 To Me.ScreenCheckList.Count - 1
			With Me.ScreenCheckList(i)
				If .Code = argCode Then
					Check = .Check()
				End If
			End With
		Next
	End Function

	Class ScreenCheck

		Private pv_Name As String
		Public Property Name() As String
			Get
				Return pv_Name
			End Get
			Set(ByVal value As String)
				pv_Name = value
			End Set
		End Property

		Private pv_Code As String
		Public Property Code() As String
			Get
				Return pv_Code
			End Get
			Set(ByVal value As String)
				pv_Code = value
			End Set
		End Property

		Private pv_TrueDetect As Integer
		Public Property TrueDetect() As Integer
			Get
				Return pv_TrueDetect
			End Get
			Set(ByVal value As Integer)
				pv_TrueDetect = value
			End Set
		End Property

		Private pv_FalseDetect As Integer
		Public Property FalseDetect() As Integer
			Get
				Return pv_FalseDetect
			End Get
			Set(ByVal value As Integer)
				pv_FalseDetect = value
			End Set
		End Property

		Private pv_CheckItems As New List(Of CheckItem)
		Public Property CheckItems() As List(Of CheckItem)
			Get
				Return pv_CheckItems
			End Get
			Set(ByVal value As List(Of CheckItem))
				pv_CheckItems = value
			End Set
		End Property

		Public Sub AddCheckItem(ByRef argCheckItem As CheckItem)
			Me.pv_CheckItems.Add(argCheckItem)
			argCheckItem.Initialize()
		End Sub

		''' <summary>
		''' An empty item list yields True; otherwise the loop stops at the first item that fails.
		''' </summary>
		Function Check() As Boolean
			Check = True
			For i As Integer = 0 To pv_CheckItems.Count - 1
				With pv_CheckItems(i)
					' Opposition 0 passes on Result True and 1 passes on Result False; any other
					' Opposition value always fails.
					If (.Result And .Opposition = 0) Or (.Result = False And .Opposition = 1) Then
						' 0:Positive検出時True 1:Negative検出時True
					Else
						Check = False
						Exit For
					End If
				End With
			Next
		End Function

		Class CheckItem
			''' <summary>
			''' Created with the item; its EventUpdated is what changes Result.
			''' </summary>
			Public WithEvents Capture As New Capture

			#Region " メンバ "
			Private pv_Name As String
			Public Property Name() As String
				Get
					Return pv_Name
				End Get
				Set(ByVal value As String)
					pv_Name = value
				End Set
			End Property

			Private pv_Range As String
			Public Property Range() As String
				Get
					Return pv_Range
				End Get
				Set(ByVal value As String)
					pv_Range = value
				End Set
			End Property

			Private pv_Color As String
			Public Property Color() As String
				Get
					Return pv_Color
				End Get
				Set(ByVal value As String)
					pv_Color = value
				End Set
			End Property

			Private pv_RemLimit As Integer
			Public Property RemLimit() As Integer
				Get
					Return pv_RemLimit
				End Get
				Set(ByVal value As Integer)
					pv_RemLimit = value
				End Set
			End Property

			Private pv_Opposition As Byte
			Public Property Opposition() As Byte
				Get
					Return pv_Opposition
				End Get
				Set(ByVal value As Byte)
					pv_Opposition = value
				End Set
			End Property


			Private pv_Interval As Integer
			Public Property Interval() As Integer
				Get
					Return pv_Interval
				End Get
				Set(ByVal value As Integer)
					pv_Interval = value
				End Set
			End Property

			Private pv_Interlace As Byte
			Public Property Interlace() As Byte
				Get
					Return pv_Interlace
				End Get
				Set(ByVal value As Byte)
					pv_Interlace = value
				End Set
			End Property

			Private pv_TrueDetect As Integer
			Public Property TrueDetect() As Integer
				Get
					Return pv_TrueDetect
				End Get
				Set(ByVal value As Integer)
					pv_TrueDetect = value
				End Set
			End Property

			Private pv_FalseDetect As Integer
			Public Property FalseDetect() As Integer
				Get
					Return pv_FalseDetect
				End Get
				Set(ByVal value As Integer)
					pv_FalseDetect = value
				End Set
			End Property

			Private pv_Result As Boolean
			Public Property Result() As Boolean
				Get
					Return pv_Result
				End Get
				Set(ByVal value As Boolean)
					pv_Result = value
				End Set
			End Property


			Public Event EventStateChanged(ByVal state As Boolean)
			#End Region

			#Region " メソッド "
			Public Sub Initialize()
				' Range must hold four comma-separated integers, such as "10,20,110,220", giving
				' start (10,20) and end (110,220). Fewer parts throw, and the outer Catch in
				' ScreenCheckInfo.Initialize sets Initialized False.
				Dim strRange() As String = Split(Me.Range, ",")

				With Me.Capture
					If Me.Interlace = 0 Then
						.Interlace = False
					Else
						.Interlace = True
					End If
					.Interval = Me.Interval
					.ReLimit = Me.RemLimit
					.StandardColorString = Me.Color

					With .TargetRange
						.StartPosition.X = strRange(0)
						.StartPosition.Y = strRange(1)
						.EndPosition.X = strRange(2)
						.EndPosition.Y = strRange(3)
						.Initialize()
					End With

					' Updates stay off until Start turns them on.
					.UpdateEnable = False
				End With
			End Sub

			Sub Start()
				With Me.Capture
					.UpdateEnable = True
					.StartThread()
				End With
			End Sub

			Sub StopProcess()
				With Me.Capture
					.UpdateEnable = False
					.StopThread()
					' Counts and Result reset so a restarted item must reach its thresholds again from
					' zero before Check reports it.
					.TrueCount = 0
					.FalseCount = 0
				End With
				Me.Result = False
			End Sub

			#End Region

			#Region " イベントハンドラ "
			''' <summary>
			''' Result latches: it becomes True once TrueCount reaches TrueDetect and stays True
			''' until FalseCount reaches FalseDetect. False is tested second, so it wins when both
			''' are met; with TrueDetect 3, FalseDetect 2 and counts 3 and 2, Result is False.
			''' </summary>
			Private Sub Capture_EventUpdated() Handles Capture.EventUpdated
				If Me.Capture.TrueCount >= Me.TrueDetect Then
					Me.Result = True
				End If
				If Me.Capture.FalseCount >= Me.FalseDetect Then
					Me.Result = False
				End If

				' Raised on every update, even when Result did not change.
				RaiseEvent EventStateChanged(Me.Result)
			End Sub
			#End Region
		End Class
	End Class
End Class
