' Defines immutable plan-projection geometry records and the checks that guard them.
' ProjectionPlanGeometryFeature gathers a feature's owners, appearance, primitives and anchor
' curves. Its constructor validates and orders these, then derives a revision string from the
' finished object. ProjectionPlanGeometrySnapshot groups features with quality issues, requires
' unique feature keys, requires that issues only point at features it holds, and derives its own
' revision. ProjectionPlanCategoryClassifier maps a feature to sorted category keys using the
' model elements that own it. ProjectionPlanGeometryValidation holds shared text, number, vector
' and angle checks.
Imports System.Collections.ObjectModel

Namespace DrawingCore
	''' <summary>
	''' Ties one line, arc or polyline primitive to the key it is anchored by, plus a flag for
	''' physical elevation.
	''' </summary>
	Public NotInheritable Class ProjectionPlanAnchorCurve
		Public Sub New(primitiveKey As String, primitive As ProjectionPlanPrimitive)
			' HasPhysicalElevation defaults to True when the caller does not pass it.
			Me.New(primitiveKey, primitive, True)
		End Sub

		Public Sub New(primitiveKey As String, primitive As ProjectionPlanPrimitive, hasPhysicalElevation As Boolean)
			If primitive Is Nothing Then
				Throw New ArgumentNullException(NameOf(primitive))
			End If
			' TypeOf checks also accept types derived from the three allowed primitive types.
			If Not TypeOf primitive Is ProjectionPlanLinePrimitive AndAlso
			   Not TypeOf primitive Is ProjectionPlanArcPrimitive AndAlso
			   Not TypeOf primitive Is ProjectionPlanPolylinePrimitive Then
				Throw New ArgumentException("Якорь может ссылаться только на отрезок, дугу или полилинию.", NameOf(primitive))
			End If
			' The key must be non-blank text and is stored exactly as given, without trimming.
			Me.PrimitiveKey = ProjectionPlanGeometryValidation.RequiredText(primitiveKey, NameOf(primitiveKey))
			Me.Primitive = primitive
			Me.HasPhysicalElevation = hasPhysicalElevation
		End Sub

		Public ReadOnly Property PrimitiveKey As String
		Public ReadOnly Property Primitive As ProjectionPlanPrimitive
		Public ReadOnly Property HasPhysicalElevation As Boolean
	End Class

	''' <summary>
	''' Every incoming sequence is enumerated into a new list and wrapped read-only, so later
	''' changes to the caller's collections do not reach the feature.
	''' </summary>
	Public NotInheritable Class ProjectionPlanGeometryFeature
		Private ReadOnly ownerSemanticKeysValue As ReadOnlyCollection(Of String)
		Private ReadOnly primitivesValue As ReadOnlyCollection(Of ProjectionPlanPrimitive)
		Private ReadOnly anchorCurvesValue As ReadOnlyCollection(Of ProjectionPlanAnchorCurve)

		Public Sub New(stableKey As String,
					   rawNativeId As String,
					   sourceRole As String,
					   sourceKind As ProjectionPlanSourceKind,
					   ownershipMode As ProjectionPlanOwnershipMode,
					   ownerSemanticKeys As IEnumerable(Of String),
					   appearance As ProjectionPlanAppearance,
					   primitives As IEnumerable(Of ProjectionPlanPrimitive))
			' Convenience overload that passes no anchors and no subtype key.
			Me.New(stableKey, rawNativeId, sourceRole, sourceKind, ownershipMode, ownerSemanticKeys, appearance, primitives,
				   Array.Empty(Of ProjectionPlanAnchorCurve)(), Nothing)
		End Sub

		Public Sub New(stableKey As String,
					   rawNativeId As String,
					   sourceRole As String,
					   sourceKind As ProjectionPlanSourceKind,
					   ownershipMode As ProjectionPlanOwnershipMode,
					   ownerSemanticKeys As IEnumerable(Of String),
					   appearance As ProjectionPlanAppearance,
					   primitives As IEnumerable(Of ProjectionPlanPrimitive),
					   anchorCurves As IEnumerable(Of ProjectionPlanAnchorCurve))
			' Convenience overload that passes no subtype key.
			Me.New(stableKey, rawNativeId, sourceRole, sourceKind, ownershipMode, ownerSemanticKeys, appearance, primitives,
				   anchorCurves, Nothing)
		End Sub

		Public Sub New(stableKey As String,
					   rawNativeId As String,
					   sourceRole As String,
					   sourceKind As ProjectionPlanSourceKind,
					   ownershipMode As ProjectionPlanOwnershipMode,
					   ownerSemanticKeys As IEnumerable(Of String),
					   appearance As ProjectionPlanAppearance,
					   primitives As IEnumerable(Of ProjectionPlanPrimitive),
					   anchorCurves As IEnumerable(Of ProjectionPlanAnchorCurve),
					   categorySubtypeKey As String)
			ContractValidation.ValidateEnum(Of ProjectionPlanSourceKind)(sourceKind, NameOf(sourceKind))
			ContractValidation.ValidateEnum(Of ProjectionPlanOwnershipMode)(ownershipMode, NameOf(ownershipMode))
			If ownerSemanticKeys Is Nothing Then
				Throw New ArgumentNullException(NameOf(ownerSemanticKeys))
			End If
			If appearance Is Nothing Then
				Throw New ArgumentNullException(NameOf(appearance))
			End If
			If primitives Is Nothing Then
				Throw New ArgumentNullException(NameOf(primitives))
			End If
			If anchorCurves Is Nothing Then
				Throw New ArgumentNullException(NameOf(anchorCurves))
			End If

			' Owner keys must be non-blank and distinct under ordinal, case-sensitive comparison,
			' so "A" and "a" count as two owners.
			Dim owners As New List(Of String)()
			Dim seenOwners As New HashSet(Of String)(StringComparer.Ordinal)
			For Each ownerKey As String In ownerSemanticKeys
				Dim key As String = ProjectionPlanGeometryValidation.RequiredText(ownerKey, NameOf(ownerSemanticKeys))
				If Not seenOwners.Add(key) Then
					Throw New ArgumentException("Владельцы плановой геометрии не должны повторяться.", NameOf(ownerSemanticKeys))
				End If
				owners.Add(key)
			Next

			' The owner count must fit the mode. ExactOwners needs exactly one owner,
			' RequiresAllOwners at least one, and AllOnly and Global none. Any other mode value
			' passes with whatever owners were given.
			Select Case ownershipMode
				Case ProjectionPlanOwnershipMode.ExactOwners
					If owners.Count <> 1 Then
						Throw New ArgumentException("Точный владелец должен быть единственным.", NameOf(ownerSemanticKeys))
					End If
				Case ProjectionPlanOwnershipMode.RequiresAllOwners
					If owners.Count = 0 Then
						Throw New ArgumentException("Составная геометрия должна иметь владельцев.", NameOf(ownerSemanticKeys))
					End If
				Case ProjectionPlanOwnershipMode.AllOnly, ProjectionPlanOwnershipMode.[Global]
					If owners.Count <> 0 Then
						Throw New ArgumentException("Этот режим не допускает владельцев.", NameOf(ownerSemanticKeys))
					End If
			End Select
			' Sorting after validation makes the stored order independent of input order. Owners
			' given as ("b", "a") or ("a", "b") yield the same OwnerSemanticKeys.
			owners.Sort(StringComparer.Ordinal)

			' Primitives keep the caller's order. Null entries and an empty group are rejected,
			' but the same primitive listed twice is not rejected here.
			Dim primitiveList As New List(Of ProjectionPlanPrimitive)()
			For Each primitive As ProjectionPlanPrimitive In primitives
				If primitive Is Nothing Then
					Throw New ArgumentException("Группа содержит пустой примитив.", NameOf(primitives))
				End If
				primitiveList.Add(primitive)
			Next
			If primitiveList.Count = 0 Then
				Throw New ArgumentException("Группа плановой геометрии не может быть пустой.", NameOf(primitives))
			End If

			' Anchor keys must be unique ordinally, and each primitive may be anchored at most
			' once. Primitive matching uses reference identity, so an equal but distinct primitive
			' object does not count as a match.
			Dim anchors As New List(Of ProjectionPlanAnchorCurve)()
			Dim anchorKeys As New HashSet(Of String)(StringComparer.Ordinal)
			Dim anchoredPrimitives As New List(Of ProjectionPlanPrimitive)()
			For Each anchor As ProjectionPlanAnchorCurve In anchorCurves
				If anchor Is Nothing Then
					Throw New ArgumentException("Группа содержит пустой якорь кривой.", NameOf(anchorCurves))
				End If
				If Not anchorKeys.Add(anchor.PrimitiveKey) Then
					Throw New ArgumentException("Ключ якорного примитива должен быть уникальным.", NameOf(anchorCurves))
				End If
				If anchoredPrimitives.Any(Function(value) ReferenceEquals(value, anchor.Primitive)) Then
					Throw New ArgumentException("Примитив не может иметь несколько якорных ключей.", NameOf(anchorCurves))
				End If
				' Counts reference matches in the group. A primitive listed twice gives 2 and one
				' not listed gives 0, and both cases throw.
				If primitiveList.Where(Function(value) ReferenceEquals(value, anchor.Primitive)).Count() <> 1 Then
					Throw New ArgumentException("Якорный примитив должен ровно один раз входить в группу.", NameOf(anchorCurves))
				End If
				anchoredPrimitives.Add(anchor.Primitive)
				anchors.Add(anchor)
			Next
			' Anchors are stored sorted by PrimitiveKey, unlike primitives, which keep the input
			' order.
			anchors.Sort(Function(first As ProjectionPlanAnchorCurve, second As ProjectionPlanAnchorCurve) _
							 StringComparer.Ordinal.Compare(first.PrimitiveKey, second.PrimitiveKey))

			' Text fields are checked after the collections, so a bad collection is reported
			' before a blank stableKey.
			Me.StableKey = ProjectionPlanGeometryValidation.RequiredText(stableKey, NameOf(stableKey))
			Me.RawNativeId = ProjectionPlanGeometryValidation.RequiredText(rawNativeId, NameOf(rawNativeId))
			Me.SourceRole = ProjectionPlanGeometryValidation.RequiredText(sourceRole, NameOf(sourceRole))
			' Nothing means there is no subtype key. An empty or whitespace value is rejected
			' rather than treated as absent.
			If categorySubtypeKey IsNot Nothing Then
				categorySubtypeKey = ProjectionPlanGeometryValidation.RequiredText(categorySubtypeKey, NameOf(categorySubtypeKey))
			End If
			Me.CategorySubtypeKey = categorySubtypeKey
			Me.SourceKind = sourceKind
			Me.OwnershipMode = ownershipMode
			ownerSemanticKeysValue = New ReadOnlyCollection(Of String)(owners)
			Me.Appearance = appearance
			primitivesValue = New ReadOnlyCollection(Of ProjectionPlanPrimitive)(primitiveList)
			anchorCurvesValue = New ReadOnlyCollection(Of ProjectionPlanAnchorCurve)(anchors)
			' This must stay last. The revision helper receives Me, so it may run only after every
			' property and backing list has been assigned.
			FeatureGeometryRevision = ProjectionPlanGeometryRevision.FeatureGeometry(Me)
		End Sub

		Public ReadOnly Property StableKey As String
		Public ReadOnly Property RawNativeId As String
		Public ReadOnly Property SourceRole As String
		Public ReadOnly Property CategorySubtypeKey As String
		Public ReadOnly Property SourceKind As ProjectionPlanSourceKind
		Public ReadOnly Property OwnershipMode As ProjectionPlanOwnershipMode

		Public ReadOnly Property OwnerSemanticKeys As IReadOnlyList(Of String)
			Get
				Return ownerSemanticKeysValue
			End Get
		End Property

		Public ReadOnly Property Appearance As ProjectionPlanAppearance

		Public ReadOnly Property Primitives As IReadOnlyList(Of ProjectionPlanPrimitive)
			Get
				Return primitivesValue
			End Get
		End Property

		Public ReadOnly Property AnchorCurves As IReadOnlyList(Of ProjectionPlanAnchorCurve)
			Get
				Return anchorCurvesValue
			End Get
		End Property

		''' <summary>
		''' Set once in the constructor from the fully built feature.
		''' </summary>
		Public ReadOnly Property FeatureGeometryRevision As String
	End Class

	''' <summary>
	''' One quality problem with a code and message. A null FeatureStableKey means the issue is not
	''' tied to any feature, while a blank one is rejected.
	''' </summary>
	Public NotInheritable Class ProjectionPlanGeometryQualityIssue
		Public Sub New(code As String, message As String, Optional featureStableKey As String = Nothing)
			Me.Code = ProjectionPlanGeometryValidation.RequiredText(code, NameOf(code))
			Me.Message = ProjectionPlanGeometryValidation.RequiredText(message, NameOf(message))
			If featureStableKey IsNot Nothing Then
				featureStableKey = ProjectionPlanGeometryValidation.RequiredText(featureStableKey, NameOf(featureStableKey))
			End If
			Me.FeatureStableKey = featureStableKey
		End Sub

		Public ReadOnly Property Code As String
		Public ReadOnly Property Message As String
		Public ReadOnly Property FeatureStableKey As String
	End Class

	''' <summary>
	''' Immutable set of features and quality issues, both kept in input order, with a revision
	''' derived from the two lists.
	''' </summary>
	Public NotInheritable Class ProjectionPlanGeometrySnapshot
		Private ReadOnly featuresValue As ReadOnlyCollection(Of ProjectionPlanGeometryFeature)
		Private ReadOnly qualityIssuesValue As ReadOnlyCollection(Of ProjectionPlanGeometryQualityIssue)
		''' <summary>
		''' The shared empty snapshot goes through the normal constructor, so it gets a revision
		''' like any other instance.
		''' </summary>
		Private Shared ReadOnly emptyValue As New ProjectionPlanGeometrySnapshot(
			Array.Empty(Of ProjectionPlanGeometryFeature)(),
			Array.Empty(Of ProjectionPlanGeometryQualityIssue)())

		Public Sub New(features As IEnumerable(Of ProjectionPlanGeometryFeature),
					   qualityIssues As IEnumerable(Of ProjectionPlanGeometryQualityIssue))
			If features Is Nothing Then
				Throw New ArgumentNullException(NameOf(features))
			End If
			If qualityIssues Is Nothing Then
				Throw New ArgumentNullException(NameOf(qualityIssues))
			End If

			Dim featureList As New List(Of ProjectionPlanGeometryFeature)()
			' Feature StableKeys must be unique under ordinal comparison within one snapshot.
			Dim featureKeys As New HashSet(Of String)(StringComparer.Ordinal)
			For Each feature As ProjectionPlanGeometryFeature In features
				If feature Is Nothing Then
					Throw New ArgumentException("Снимок содержит пустую группу.", NameOf(features))
				End If
				If Not featureKeys.Add(feature.StableKey) Then
					Throw New ArgumentException("Ключ группы плановой геометрии должен быть уникальным.", NameOf(features))
				End If
				featureList.Add(feature)
			Next

			Dim issueList As New List(Of ProjectionPlanGeometryQualityIssue)()
			For Each issue As ProjectionPlanGeometryQualityIssue In qualityIssues
				If issue Is Nothing Then
					Throw New ArgumentException("Снимок содержит пустую проблему качества.", NameOf(qualityIssues))
				End If
				' An issue that names a feature must name one in this snapshot. Features are
				' processed first, so the key set is complete by this point.
				If issue.FeatureStableKey IsNot Nothing AndAlso Not featureKeys.Contains(issue.FeatureStableKey) Then
					Throw New ArgumentException("Проблема качества ссылается на отсутствующую группу.", NameOf(qualityIssues))
				End If
				issueList.Add(issue)
			Next

			featuresValue = New ReadOnlyCollection(Of ProjectionPlanGeometryFeature)(featureList)
			qualityIssuesValue = New ReadOnlyCollection(Of ProjectionPlanGeometryQualityIssue)(issueList)
			' Computed from the same lists that were just wrapped, so Revision matches what
			' Features and QualityIssues expose.
			Revision = ProjectionPlanGeometryRevision.Snapshot(featureList, issueList)
		End Sub

		Public Shared ReadOnly Property Empty As ProjectionPlanGeometrySnapshot
			Get
				Return emptyValue
			End Get
		End Property

		Public ReadOnly Property Features As IReadOnlyList(Of ProjectionPlanGeometryFeature)
			Get
				Return featuresValue
			End Get
		End Property

		Public ReadOnly Property QualityIssues As IReadOnlyList(Of ProjectionPlanGeometryQualityIssue)
			Get
				Return qualityIssuesValue
			End Get
		End Property

		Public ReadOnly Property Revision As String

		''' <summary>
		''' True only when both lists are empty, so a snapshot holding only issues is not empty.
		''' </summary>
		Public ReadOnly Property IsEmpty As Boolean
			Get
				Return Features.Count = 0 AndAlso QualityIssues.Count = 0
			End Get
		End Property
	End Class

	''' <summary>
	''' Static-only helper that turns a feature and its model elements into category keys.
	''' </summary>
	Friend NotInheritable Class ProjectionPlanCategoryClassifier
		Private Sub New()
		End Sub

		''' <summary>
		''' Returns "element-kind/" followed by the element's LogicalKind. A non-model reference
		''' throws instead of producing a key.
		''' </summary>
		Friend Shared Function ModelCategoryKey(reference As SourceElementReference) As String
			If reference Is Nothing Then
				Throw New ArgumentNullException(NameOf(reference))
			End If
			If reference.Representation <> SourceRepresentation.Model Then
				Throw New ArgumentException("Категория элемента доступна только для модели.", NameOf(reference))
			End If
			Return "element-kind/" & reference.LogicalKind
		End Function

		''' <summary>
		''' Returns an ordinal-sorted list with no duplicates. Every element must be a model element
		''' with a unique semantic key, and this is checked up front for all elements, whichever
		''' rule later decides the result.
		''' </summary>
		Friend Shared Function FeatureCategoryKeys(feature As ProjectionPlanGeometryFeature, elements As IEnumerable(Of SourceElementSnapshot)) As IReadOnlyList(Of String)
			If feature Is Nothing Then
				Throw New ArgumentNullException(NameOf(feature))
			End If
			If elements Is Nothing Then
				Throw New ArgumentNullException(NameOf(elements))
			End If

			Dim elementByKey As New Dictionary(Of String, SourceElementSnapshot)(StringComparer.Ordinal)
			For Each element As SourceElementSnapshot In elements
				If element Is Nothing Then
					Throw New ArgumentException("Состав элементов содержит пустое значение.", NameOf(elements))
				End If
				If element.Reference.Representation <> SourceRepresentation.Model Then
					Throw New ArgumentException("Классификация допускает только элементы модели.", NameOf(elements))
				End If
				If elementByKey.ContainsKey(element.Reference.SemanticKey) Then
					Throw New ArgumentException("Семантический ключ модели должен быть уникальным.", NameOf(elements))
				End If
				elementByKey.Add(element.Reference.SemanticKey, element)
			Next

			Dim ownerCategories As New SortedSet(Of String)(StringComparer.Ordinal)
			' Owners are looked up for ExactOwners and RequiresAllOwners features even when a
			' subtype key will decide the result, so a missing owner throws in either case.
			If feature.OwnershipMode = ProjectionPlanOwnershipMode.ExactOwners OrElse
			   feature.OwnershipMode = ProjectionPlanOwnershipMode.RequiresAllOwners Then
				For Each ownerKey As String In feature.OwnerSemanticKeys
					Dim owner As SourceElementSnapshot = Nothing
					If Not elementByKey.TryGetValue(ownerKey, owner) Then
						Throw New ArgumentException("Владелец плановой геометрии отсутствует в составе моделей.", NameOf(elements))
					End If
					ownerCategories.Add(ModelCategoryKey(owner.Reference))
				Next
			End If

			' The first matching rule wins: the explicit subtype key, then "axis/" plus the role
			' for GlobalAxis sources, then "standalone-plan/" plus the role for AllOnly, otherwise
			' the owner categories. For example, owners with logical kinds Wall, Wall and Door
			' give ("element-kind/Door", "element-kind/Wall"). A Global-mode feature with no
			' subtype key that is not a GlobalAxis source gets an empty list.
			Dim categories As New SortedSet(Of String)(StringComparer.Ordinal)
			If feature.CategorySubtypeKey IsNot Nothing Then
				categories.Add(feature.CategorySubtypeKey)
			ElseIf feature.SourceKind = ProjectionPlanSourceKind.GlobalAxis Then
				categories.Add("axis/" & feature.SourceRole)
			ElseIf feature.OwnershipMode = ProjectionPlanOwnershipMode.AllOnly Then
				categories.Add("standalone-plan/" & feature.SourceRole)
			Else
				categories.UnionWith(ownerCategories)
			End If
			Return New ReadOnlyCollection(Of String)(categories.ToList())
		End Function
	End Class

	''' <summary>
	''' Инвариантные проверки неизменяемой геометрии проекции.
	''' Нарушения данного внутреннего контракта являются программными ошибками,
	''' а не исходными данными сборки или проверяемого пути.
	''' </summary>
	Friend NotInheritable Class ProjectionPlanGeometryValidation
		Private Sub New()
		End Sub

		''' <summary>
		''' Rejects null, empty and whitespace-only text and returns the value unchanged, so callers
		''' can validate and assign in one expression.
		''' </summary>
		Friend Shared Function RequiredText(value As String, parameterName As String) As String
			If String.IsNullOrWhiteSpace(value) Then
				Throw New ArgumentException("Текстовое значение не задано.", parameterName)
			End If
			Return value
		End Function

		''' <summary>
		''' Only a null check; the coordinates are not inspected.
		''' </summary>
		Friend Shared Sub RequiredPoint(value As ModelPoint3, parameterName As String)
			If value Is Nothing Then
				Throw New ArgumentNullException(parameterName)
			End If
		End Sub

		''' <summary>
		''' NaN and both infinities fail; every other double passes.
		''' </summary>
		Friend Shared Sub Finite(value As Double, parameterName As String)
			If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
				Throw New ArgumentException("Значение должно быть конечным числом.", parameterName)
			End If
		End Sub

		''' <summary>
		''' Compares components exactly with no tolerance, so 0.1 + 0.2 and 0.3 differ, while 0.0
		''' and -0.0 compare equal.
		''' </summary>
		Friend Shared Function SamePoint(first As ModelPoint3, second As ModelPoint3) As Boolean
			Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
		End Function

		''' <summary>
		''' Returns a unit vector. Dividing by the largest absolute component first keeps the
		''' squares in range, so huge components do not overflow to infinity. For example, (3, 4, 0)
		''' has largest component 4, scales to (0.75, 1, 0) with norm 1.25, and gives (0.6, 0.8, 0).
		''' </summary>
		Friend Shared Function NormalizeVector(value As ModelPoint3, parameterName As String) As ModelPoint3
			RequiredPoint(value, parameterName)
			Dim magnitude As Double =
				Math.Max(Math.Abs(value.X), Math.Max(Math.Abs(value.Y), Math.Abs(value.Z)))
			' This check rejects a zero vector or an infinite component. A NaN component makes
			' Math.Max return NaN, which slips past here but is caught below as a NaN norm.
			If magnitude <= 0 OrElse Double.IsInfinity(magnitude) Then
				Throw New ArgumentException("Вектор должен иметь ненулевую конечную длину.", parameterName)
			End If
			Dim x As Double = value.X / magnitude
			Dim y As Double = value.Y / magnitude
			Dim z As Double = value.Z / magnitude
			Dim componentNorm As Double = Math.Sqrt(x * x + y * y + z * z)
			If componentNorm <= 0 OrElse Double.IsNaN(componentNorm) OrElse Double.IsInfinity(componentNorm) Then
				Throw New ArgumentException("Вектор должен иметь ненулевую конечную длину.", parameterName)
			End If
			Return New ModelPoint3(x / componentNorm, y / componentNorm, z / componentNorm)
		End Function

		Friend Shared Function Dot(first As ModelPoint3, second As ModelPoint3) As Double
			Return first.X * second.X + first.Y * second.Y + first.Z * second.Z
		End Function

		''' <summary>
		''' Exact test on the cross product. Nearly parallel vectors with a tiny nonzero cross
		''' product count as independent, and any pair involving a zero vector gives False.
		''' </summary>
		Friend Shared Function AreLinearlyIndependent(first As ModelPoint3, second As ModelPoint3) As Boolean
			Dim crossX As Double = first.Y * second.Z - first.Z * second.Y
			Dim crossY As Double = first.Z * second.X - first.X * second.Z
			Dim crossZ As Double = first.X * second.Y - first.Y * second.X
			Return crossX <> 0 OrElse crossY <> 0 OrElse crossZ <> 0
		End Function

		''' <summary>
		''' Throws through NormalizeVector when the two points coincide, because the chord is then
		''' zero. The chord is scaled to unit length, so the value tested against 1e-10 is the
		''' normal's length times the cosine between chord and normal.
		''' </summary>
		Friend Shared Function ChordIsInPlane(first As ModelPoint3, second As ModelPoint3, normal As ModelPoint3) As Boolean
			Dim chord As ModelPoint3 = NormalizeVector(
				New ModelPoint3(second.X - first.X, second.Y - first.Y, second.Z - first.Z),
				NameOf(second))
			Return Math.Abs(Dot(chord, normal)) <= 1.0E-10
		End Function

		''' <summary>
		''' The start angle may be any finite value. The sweep must be nonzero and at most one full
		''' turn in either direction, so exactly ±2π is accepted.
		''' </summary>
		Friend Shared Sub ValidateAngles(startAngle As Double,
										 sweepAngle As Double,
										 startParameterName As String,
										 sweepParameterName As String)
			Finite(startAngle, startParameterName)
			Finite(sweepAngle, sweepParameterName)
			If sweepAngle = 0 OrElse Math.Abs(sweepAngle) > Math.PI * 2 Then
				Throw New ArgumentOutOfRangeException(sweepParameterName)
			End If
		End Sub

		''' <summary>
		''' Maps a finite angle into the half-open range [0, 2π). Mod keeps the sign of the
		''' dividend, so -π/2 becomes -π/2 + 2π = 3π/2.
		''' </summary>
		Friend Shared Function NormalizeAngle(value As Double) As Double
			Dim fullTurn As Double = Math.PI * 2
			Dim normalized As Double = value Mod fullTurn
			If normalized < 0 Then normalized += fullTurn
			' Adding a full turn to a tiny negative remainder can round to exactly 2π; it is
			' folded to 0 to keep the upper bound open.
			If normalized >= fullTurn Then normalized = 0
			' Replaces negative zero, which Mod yields for -0.0 or negative whole turns, with
			' positive zero. -0.0 = 0 is True, so the assignment stores +0.0.
			If normalized = 0 Then normalized = 0
			Return normalized
		End Function
	End Class
End Namespace
