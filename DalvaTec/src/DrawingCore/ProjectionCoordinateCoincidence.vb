Imports System

Namespace DrawingCore
	''' <summary>
	''' Общее правило проверки совпадения координат проекции. Цвет,
	''' штриховка и другие оформительские свойства не участвуют в этой
	''' проверке и не могут отменить геометрическое совпадение.
	''' </summary>
	Friend NotInheritable Class ProjectionCoordinateCoincidence

#Region "Конструктор"

		''' <summary>
		''' Only shared members are used, so no instances are created.
		''' </summary>
		Private Sub New()
		End Sub

#End Region

#Region "Свойства"

		' Геометрический допуск, выраженный в тех же единицах, что и
		' сравниваемые координаты. Его величина не зависит от цвета, штриховки
		' и других оформительских параметров.
		Private Const GeometryTolerance As Double = 0.0000001R

		' Машинная точность удвоенного числа с округлением до ближайшего
		' представимого значения. Для положительных конечных координат проекции
		' это относительный вклад округления, ограниченный следующей
		' двойной точностью от сравниваемой величины.
		Private Const DoubleRelativeSpacing As Double = 0.0000000000000002220446049250313R

		' Это число шагов округления, допустимых после самой крупной отдельной
		' вычисленной координаты. Отдельные формулы могут округлять координаты
		' по-разному: сумма и разность нескольких величин должны сравниваться с
		' числом, сопоставимым со входными величинами, а не с одним уменьшенным
		' результатом вычитания.
		Private Const ComparedValueRoundoffSteps As Double = 2.0R

#End Region

#Region "Методы"

		''' <summary>Сравнивает две координаты.</summary>
		''' <param name="first">Первая вычисленная координата.</param>
		''' <param name="second">Вторая вычисленная координата.</param>
		''' <remarks>
		''' Координаты считаются совпадающими, если абсолютная разность не
		''' превышает постоянный геометрический допуск вместе с оценкой
		''' округления, пропорциональной наибольшей по модулю из сравниваемых
		''' координат.
		''' </remarks>
		''' <returns>
		''' True, если координаты совпадают; в противном случае False.
		''' </returns>
		Friend Shared Function AreEqual(ByVal first As Double, ByVal second As Double) As Boolean
			' Example: at a scale of 1,000,000 the roundoff term adds about 4.4e-10 to the fixed
			' 1e-7. Near zero, the fixed tolerance dominates.
			Dim comparisonScale As Double = Math.Max(Math.Abs(first), Math.Abs(second))

			' Эта оценка покрывает машинное округление нескольких
			' уже вычисленных координатных величин, используемых при сравнении.
			Dim roundoffTolerance As Double = ComparedValueRoundoffSteps * DoubleRelativeSpacing * comparisonScale

			' A NaN coordinate never matches anything. Two equal infinities do not match either,
			' because their difference is NaN.
			Return Math.Abs(first - second) <= GeometryTolerance + roundoffTolerance
		End Function

#End Region

	End Class
End Namespace
