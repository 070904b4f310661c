''' <summary>
''' Sorts one-dimensional arrays indirectly, moving indexes rather than values. GetMap checks its
''' arguments through TestGetMapArguments, picks a DoQuickSort overload by element type or
''' comparison style, and returns an index map in which map(newPosition) holds the old index;
''' positions outside the requested range stay identity. DoQuickSort is an iterative partition sort
''' that keeps pending ranges on explicit stacks and moves indexes back and forth between two
''' working maps. MapValues applies such a map to build a reordered copy, either by gathering
''' (new-to-old) or by scattering (old-to-new), and ReverseMap converts one direction into the
''' other. The Sort overloads call GetMap and then MapValues and hand the map back through
''' new2oldIndex, while SortStrings2 instead sorts a string range in place by insertion.
''' </summary>
Friend Class Sorting

#Region "   all GetMap"

   ''' <summary>
   ''' Prepares the two working index maps for one DoQuickSort call. Both get a slot for every
   ''' element of the whole array, not just the range, so the returned map applies to the full
   ''' array. count comes back as iMax - iMin + 1, so rowMin 3 and rowMax 9 give 7.
   ''' </summary>
   Private Shared Sub InitMaps(valuesLength As Integer, ByRef mapIndexes1 As Integer(), ByRef mapIndexes2 As Integer(),
                               ByRef iMin As Integer, ByRef iMax As Integer, ByRef count As Integer)

      Dim i As Integer

      count = iMax - iMin + 1
      ReDim mapIndexes1(0 To valuesLength - 1)
      ReDim mapIndexes2(0 To valuesLength - 1)

      ' Only the first map starts as identity. Positions outside [iMin, iMax] are never written
      ' afterwards, so they stay identity in the result. Partition passes fill the second map
      ' before any range flagged to read from it is popped.
      For i = 0 To valuesLength - 1
         mapIndexes1(i) = i 'identity index -> no sort
      Next

   End Sub

   ''' <summary>
   ''' Returns a new-to-old map for positions rowMin..rowMax, ordered by comparer.Compare and
   ''' reversed when descending. Each pass pops a range and takes the element at its first position
   ''' as pivot. The remaining indexes go to the other working map: those before the pivot fill
   ''' upward from j, the rest fill downward from ir, and a leading run stays in place. In plain
   ''' ascending order, values (3,5,1,4,2) over 0..4 yield (2,4,0,3,1).
   ''' </summary>
   Private Shared Function DoQuickSort(values As Array, _
                                       descending As Boolean, comparer As IComparer,
                                       rowMin As Integer, rowMax As Integer) As Integer()

      Dim j As Integer, ir As Integer, m As Integer, n As Integer, _
          i As Integer, k As Integer, iq As Integer

      Dim weLookMap1 As Boolean, fLT As Boolean, fGT As Boolean
      Dim a As Object, l As Integer, map1 As Integer
      Dim stackSize As Integer, iStack() As Integer, jStack() As Integer, newlyMap1() As Boolean
      Dim kMap1 As Integer, kMap2 As Integer
      Dim ahead As Integer, i0 As Integer, count As Integer
      Dim i0Value As Object

      Dim map1a() As Integer = Nothing
      Dim map2a() As Integer = Nothing
      ' InitMaps returns count ByRef, and a zero-length range returns the identity map at once.
      InitMaps(values.Length, map1a, map2a, rowMin, rowMax, count)
      If (count = 0) Then Return map1a

      ' Pending ranges live on three parallel stacks indexed by ahead. ReDim with upper bound
      ' stackSize gives stackSize + 1 slots, so count 10 gives stackSize 4 and 5 slots.
      stackSize = count \ 3 + 1
      ReDim iStack(stackSize), jStack(stackSize), newlyMap1(stackSize)
      ahead = 1
      iStack(0) = rowMin
      jStack(0) = rowMax
      ' newlyMap1 records which working map holds the indexes of a pending range: True for map1a,
      ' False for map2a. The whole range starts in map1a.
      newlyMap1(0) = True
      ' Only read once iq > j, and iq only passes j just before i0Value is set below.
      i0Value = Nothing
      ' Each pass pops the most recently pushed range [j, ir]. The lower part is pushed before the
      ' upper part, so the upper part is processed first.
      Do While (ahead > 0)
         n += 1
         ahead -= 1
         j = iStack(ahead)
         ir = jStack(ahead)
         ' weLookMap1 selects the map this range is read from. All partition writes go to the
         ' other map, and final positions always go to map1a.
         weLookMap1 = newlyMap1(ahead)

         If (weLookMap1) Then
            kMap1 = map1a(j)
         Else
            kMap1 = map2a(j)
         End If
         ' The pivot is the element whose index sits at position j of the current map. kMap1 keeps
         ' its original index for the final placement.
         a = values.GetValue(kMap1)

         ' i is the next free slot for elements that go before the pivot, and l is the next free
         ' slot counting down from the top for the rest. iq is the last position of the run kept
         ' in place. k becomes 1 once anything is written to the other map, and from then on the
         ' run can only shrink.
         i = j
         l = ir
         k = 0
         iq = j
         ' Scans the rest of the range once. Each index ends up either in the run or written once
         ' into the other map, so the lower part, the pivot with its run, and the upper part
         ' together cover j..ir.
         For i0 = j + 1 To ir
            If (weLookMap1) Then
               kMap2 = map1a(i0)
            Else
               kMap2 = map2a(i0)
            End If
            ' fLT is True when the element belongs before the pivot in the requested order. Equal
            ' elements never count as before, so they go to the upper side or the run.
            If (descending) Then
               fLT = comparer.Compare(values.GetValue(kMap2), a) > 0
            Else
               fLT = comparer.Compare(values.GetValue(kMap2), a) < 0
            End If

            ' The run at positions j+1..iq holds elements not before the pivot, in order. When a
            ' new such element sorts before the run's last value (fGT), that last value is moved
            ' to the top of the other map. This repeats until the run's last value no longer
            ' follows the new element. In the example, the run holding 5 meets 4, so index 1 goes
            ' to map2a(4) and the run empties.
            If Not fLT Then
               Do While (iq > j)
                  If (descending) Then
                     fGT = comparer.Compare(values.GetValue(kMap2), i0Value) > 0
                  Else
                     fGT = comparer.Compare(values.GetValue(kMap2), i0Value) < 0
                  End If
                  If fGT Then
                     iq -= 1
                     If (weLookMap1) Then
                        map2a(l) = map1 ' a element of map2a containing indexes to map1a !
                     Else
                        map1a(l) = map1 ' a element of map2a containing indexes to map1a !
                     End If
                     l = l - 1
                     k = 1
                     ' When iq falls back to j the run is empty, and the loop ends by its
                     ' condition. Because k is now 1 the run cannot grow again.
                     If iq > j Then
                        If weLookMap1 Then
                           map1 = map1a(iq)
                        Else
                           map1 = map2a(iq)
                        End If
                        i0Value = values.GetValue(map1)
                     End If
                  Else
                     Exit Do
                  End If
               Loop
            End If

            ' Elements before the pivot go to the other map in scan order, starting at j. This
            ' sets k, because the run is kept at positions j+1..iq of the current map and can only
            ' grow while every scanned element has joined it.
            If (fLT) Then
               If (weLookMap1) Then
                  map2a(i) = kMap2
               Else
                  map1a(i) = kMap2
               End If
               i += 1
               k = 1
            Else
               ' While k is 0 every scanned element has joined the run, so iq + 1 equals i0 here
               ' and the run extends by this element.
               If k = 0 Then
                  iq += 1
                  If weLookMap1 Then
                     map1 = map1a(iq)
                  Else
                     map1 = map2a(iq)
                  End If
                  i0Value = values.GetValue(map1)
               Else
                  ' Once the run is closed, an element not before the pivot that survives the run
                  ' check is written to the other map, filling downward from ir.
                  If weLookMap1 Then
                     map2a(l) = kMap2
                  Else
                     map1a(l) = kMap2
                  End If
                  l -= 1
               End If
            End If

         Next i0
         m += iq - j + 1

         ' The pivot and its run are final and always go to map1a, starting at slot i. With no run
         ' only the pivot is written. Otherwise positions j..iq are shifted by i - j. Copying from
         ' iq downward matters when the source is map1a itself: the shift is to the right, so
         ' slots would otherwise be overwritten before they are read. The last slot used is i + iq
         ' - j, which equals l.
         If (iq = j) Then
            map1a(i) = kMap1
         Else
            If (weLookMap1) Then
               If (i > j) Then
                  For i0 = iq To j Step -1
                     map1a(i + i0 - j) = map1a(i0)
                  Next i0
               End If
            Else
               For i0 = iq To j Step -1
                  map1a(i + i0 - j) = map2a(i0)
               Next i0
            End If
         End If
         ' A lower part of exactly one element is final. If it sits in map2a it is copied to
         ' map1a, the only map returned. A larger part is pushed with the flag flipped, since its
         ' indexes now sit in the other map, and an empty part pushes nothing.
         If (i - j = 1) Then
            If (weLookMap1) Then
               map1a(j) = map2a(j)
            End If
            m += 1
         Else
            If (i > j) Then
               iStack(ahead) = j
               jStack(ahead) = i - 1
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If
         ' The upper part occupies l+1..ir of the other map and is handled the same way. In the
         ' example, the first pass leaves map2a = (2,4,_,3,1) and map1a(2) = 0, then pushes [0,1]
         ' and [3,4], both read from map2a.
         If (ir - l = 1) Then
            If (weLookMap1) Then
               map1a(ir) = map2a(ir)
            End If
            m += 1
         Else
            If (ir > l) Then
               iStack(ahead) = l + 1
               jStack(ahead) = ir
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If

      Loop
      map2a = Nothing
      iStack = Nothing
      jStack = Nothing
      newlyMap1 = Nothing

      ' When the stack is empty every position of the range has been finalised in map1a, by pivot
      ' placement or by the single-element copies.
      Return map1a

   End Function

   ''' <summary>
   ''' Same partition scheme as the comparer overload, but each element is compared through its own
   ''' IComparable.CompareTo. The scanned element is the one called, so every element read in the
   ''' range must be non-Nothing. GetMap uses this overload for array types other than Integer,
   ''' String and Single.
   ''' </summary>
   Private Shared Function DoQuickSort(values As Array, descending As Boolean,
                                       rowMin As Integer, rowMax As Integer) As Integer()

      Dim j As Integer, ir As Integer, m As Integer, n As Integer, i As Integer, k As Integer, iq As Integer
      Dim weLookMap1 As Boolean, fLT As Boolean, fGT As Boolean
      Dim a As IComparable, l As Integer, map1 As Integer
      Dim stackSize As Integer, iStack() As Integer, jStack() As Integer, newlyMap1() As Boolean
      Dim kMap1 As Integer, kMap2 As Integer
      Dim ahead As Integer, i0 As Integer, count As Integer
      Dim tmp As IComparable, i0Value As IComparable

      Dim map1a() As Integer = Nothing
      Dim map2a() As Integer = Nothing
      InitMaps(values.Length, map1a, map2a, rowMin, rowMax, count)
      If (count = 0) Then Return map1a

      stackSize = count \ 3 + 1
      ReDim iStack(stackSize), jStack(stackSize), newlyMap1(stackSize)
      ahead = 1
      iStack(0) = rowMin
      jStack(0) = rowMax
      newlyMap1(0) = True
      i0Value = Nothing ' seem's to be a heavy maneuver to avoid irritating warning
      Do While (ahead > 0)
         n += 1
         ahead -= 1
         j = iStack(ahead)
         ir = jStack(ahead)
         weLookMap1 = newlyMap1(ahead)

         If (weLookMap1) Then
            kMap1 = map1a(j)
         Else
            kMap1 = map2a(j)
         End If
         ' a is the pivot value, fixed for the whole pass.
         a = values.GetValue(kMap1)

         i = j
         l = ir
         k = 0
         iq = j
         For i0 = j + 1 To ir
            If (weLookMap1) Then
               kMap2 = map1a(i0)
            Else
               kMap2 = map2a(i0)
            End If
            ' tmp holds the scanned element once and is compared with both the pivot a and the
            ' run's last value i0Value.
            tmp = values.GetValue(kMap2)
            If (descending) Then
               fLT = (tmp.CompareTo(a) > 0)
            Else
               fLT = (tmp.CompareTo(a) < 0)
            End If

            If Not fLT Then
               ' Trims the run from its end while tmp sorts before the run's last value, as in the
               ' comparer overload. The popped indexes fill the other map downward from ir.
               Do While (iq > j)
                  If (descending) Then
                     fGT = (tmp.CompareTo(i0Value) > 0)
                  Else
                     fGT = (tmp.CompareTo(i0Value) < 0)
                  End If
                  If fGT Then
                     iq -= 1
                     If (weLookMap1) Then
                        map2a(l) = map1 ' a element of map2a containing indexes to map1a !
                     Else
                        map1a(l) = map1 ' a element of map2a containing indexes to map1a !
                     End If
                     l = l - 1
                     k = 1
                     If iq > j Then
                        If weLookMap1 Then
                           map1 = map1a(iq)
                        Else
                           map1 = map2a(iq)
                        End If
                        i0Value = values.GetValue(map1)
                     End If
                  Else
                     Exit Do
                  End If
               Loop
            End If

            If (fLT) Then
               If (weLookMap1) Then
                  map2a(i) = kMap2
               Else
                  map1a(i) = kMap2
               End If
               i += 1
               k = 1
            Else
               ' While k is 0, iq catches up with i0 here, so the run's last value becomes tmp's
               ' element.
               If k = 0 Then
                  iq += 1
                  If weLookMap1 Then
                     map1 = map1a(iq)
                  Else
                     map1 = map2a(iq)
                  End If
                  i0Value = values.GetValue(map1)
               Else
                  If weLookMap1 Then
                     map2a(l) = kMap2
                  Else
                     map1a(l) = kMap2
                  End If
                  l -= 1
               End If
            End If

         Next i0
         m += iq - j + 1

         ' The pivot and run are copied into map1a at slot i, walking downward so that an
         ' overlapping right shift inside map1a reads each slot before writing it.
         If (iq = j) Then
            map1a(i) = kMap1
         Else
            If (weLookMap1) Then
               If (i > j) Then
                  For i0 = iq To j Step -1
                     map1a(i + i0 - j) = map1a(i0)
                  Next i0
               End If
            Else
               For i0 = iq To j Step -1
                  map1a(i + i0 - j) = map2a(i0)
               Next i0
            End If
         End If
         If (i - j = 1) Then
            If (weLookMap1) Then
               map1a(j) = map2a(j)
            End If
            m += 1
         Else
            If (i > j) Then
               iStack(ahead) = j
               jStack(ahead) = i - 1
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If
         If (ir - l = 1) Then
            If (weLookMap1) Then
               map1a(ir) = map2a(ir)
            End If
            m += 1
         Else
            If (ir > l) Then
               iStack(ahead) = l + 1
               jStack(ahead) = ir
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If

      Loop
      map2a = Nothing
      iStack = Nothing
      jStack = Nothing
      newlyMap1 = Nothing

      Return map1a

   End Function

   ''' <summary>
   ''' Same scheme using Visual Basic's string operators, so the ordering follows the Option Compare
   ''' setting in effect for this file. Values are read from the array by index each time rather
   ''' than cached.
   ''' </summary>
   Private Shared Function DoQuickSort(values() As String, descending As Boolean,
                                       rowMin As Integer, rowMax As Integer) As Integer()

      Dim j As Integer, ir As Integer, m As Integer, n As Integer, i As Integer, k As Integer, iq As Integer
      Dim weLookMap1 As Boolean, fLT As Boolean, fGT As Boolean
      Dim l As Integer, map1 As Integer
      Dim stackSize As Integer, iStack() As Integer, jStack() As Integer, newlyMap1() As Boolean
      Dim kMap1 As Integer, kMap2 As Integer
      Dim ahead As Integer, i0 As Integer, count As Integer

      Dim map1a() As Integer = Nothing
      Dim map2a() As Integer = Nothing
      InitMaps(values.Length, map1a, map2a, rowMin, rowMax, count)
      If (count = 0) Then Return map1a

      stackSize = count \ 3 + 1
      ReDim iStack(stackSize), jStack(stackSize), newlyMap1(stackSize)
      ahead = 1
      iStack(0) = rowMin
      jStack(0) = rowMax
      newlyMap1(0) = True
      Do While (ahead > 0)
         n += 1
         ahead -= 1
         j = iStack(ahead)
         ir = jStack(ahead)
         weLookMap1 = newlyMap1(ahead)

         If (weLookMap1) Then
            kMap1 = map1a(j)
         Else
            kMap1 = map2a(j)
         End If

         i = j
         l = ir
         k = 0
         iq = j
         For i0 = j + 1 To ir
            If (weLookMap1) Then
               kMap2 = map1a(i0)
            Else
               kMap2 = map2a(i0)
            End If
            If (descending) Then
               ' kMap1 keeps the pivot's original index for the whole pass, so values(kMap1) is
               ' always the pivot value.
               fLT = values(kMap2) > values(kMap1)
            Else
               fLT = values(kMap2) < values(kMap1)
            End If

            If Not fLT Then
               Do While (iq > j)
                  If (descending) Then
                     ' map1 is the original index of the run's last element. It is only read while
                     ' iq > j, and by then the k = 0 branch has set it.
                     fGT = values(kMap2) > values(map1)
                  Else
                     fGT = values(kMap2) < values(map1)
                  End If
                  If fGT Then
                     iq -= 1
                     If (weLookMap1) Then
                        map2a(l) = map1 ' a element of map2a containing indexes to map1a !
                     Else
                        map1a(l) = map1 ' a element of map2a containing indexes to map1a !
                     End If
                     l = l - 1
                     k = 1
                     If iq > j Then
                        If weLookMap1 Then
                           map1 = map1a(iq)
                        Else
                           map1 = map2a(iq)
                        End If
                     End If
                  Else
                     Exit Do
                  End If
               Loop
            End If

            If (fLT) Then
               If (weLookMap1) Then
                  map2a(i) = kMap2
               Else
                  map1a(i) = kMap2
               End If
               i += 1
               k = 1
            Else
               If k = 0 Then
                  ' Extends the run to i0 and records its new last index in map1.
                  iq += 1
                  If weLookMap1 Then
                     map1 = map1a(iq)
                  Else
                     map1 = map2a(iq)
                  End If
               Else
                  If weLookMap1 Then
                     map2a(l) = kMap2
                  Else
                     map1a(l) = kMap2
                  End If
                  l -= 1
               End If
            End If

         Next i0
         m += iq - j + 1

         ' Final placement into map1a works as in the other overloads: the pivot alone at i when
         ' there is no run, otherwise positions j..iq copied downward into slots i onward.
         If (iq = j) Then
            map1a(i) = kMap1
         Else
            If (weLookMap1) Then
               If (i > j) Then
                  For i0 = iq To j Step -1
                     map1a(i + i0 - j) = map1a(i0)
                  Next i0
               End If
            Else
               For i0 = iq To j Step -1
                  map1a(i + i0 - j) = map2a(i0)
               Next i0
            End If
         End If
         If (i - j = 1) Then
            If (weLookMap1) Then
               map1a(j) = map2a(j)
            End If
            m += 1
         Else
            If (i > j) Then
               iStack(ahead) = j
               jStack(ahead) = i - 1
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If
         If (ir - l = 1) Then
            If (weLookMap1) Then
               map1a(ir) = map2a(ir)
            End If
            m += 1
         Else
            If (ir > l) Then
               iStack(ahead) = l + 1
               jStack(ahead) = ir
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If

      Loop
      map2a = Nothing
      iStack = Nothing
      jStack = Nothing
      newlyMap1 = Nothing

      Return map1a

   End Function

   ''' <summary>
   ''' Same scheme using StrComp with the given CompareMethod. StrComp returns -1, 0 or 1, so fLT
   ''' and fGT test for exactly -1, or exactly 1 when descending, and equal strings count as not
   ''' before.
   ''' </summary>
   Private Shared Function DoQuickSort(values() As String, descending As Boolean, method As CompareMethod,
                                       rowMin As Integer, rowMax As Integer) As Integer()

      Dim j As Integer, ir As Integer, m As Integer, n As Integer, i As Integer, k As Integer, iq As Integer
      Dim weLookMap1 As Boolean, fLT As Boolean, fGT As Boolean
      Dim l As Integer, map1 As Integer
      Dim stackSize As Integer, iStack() As Integer, jStack() As Integer, newlyMap1() As Boolean
      Dim kMap1 As Integer, kMap2 As Integer
      Dim ahead As Integer, i0 As Integer, count As Integer

      Dim map1a() As Integer = Nothing
      Dim map2a() As Integer = Nothing
      InitMaps(values.Length, map1a, map2a, rowMin, rowMax, count)
      If (count = 0) Then Return map1a

      stackSize = count \ 3 + 1
      ReDim iStack(stackSize), jStack(stackSize), newlyMap1(stackSize)
      ahead = 1
      iStack(0) = rowMin
      jStack(0) = rowMax
      newlyMap1(0) = True
      Do While (ahead > 0)
         n += 1
         ahead -= 1
         j = iStack(ahead)
         ir = jStack(ahead)
         weLookMap1 = newlyMap1(ahead)

         If (weLookMap1) Then
            kMap1 = map1a(j)
         Else
            kMap1 = map2a(j)
         End If

         i = j
         l = ir
         k = 0
         iq = j
         For i0 = j + 1 To ir
            If (weLookMap1) Then
               kMap2 = map1a(i0)
            Else
               kMap2 = map2a(i0)
            End If
            If (descending) Then
               ' Comparing values(kMap2) against values(kMap1) places the scanned string relative
               ' to the pivot.
               fLT = StrComp(values(kMap2), values(kMap1), method) = 1
            Else
               fLT = StrComp(values(kMap2), values(kMap1), method) = -1
            End If

            If Not fLT Then
               Do While (iq > j)
                  If (descending) Then
                     ' This compares against the run's last string, found through map1.
                     fGT = StrComp(values(kMap2), values(map1), method) = 1
                  Else
                     fGT = StrComp(values(kMap2), values(map1), method) = -1
                  End If
                  If fGT Then
                     iq -= 1
                     If (weLookMap1) Then
                        map2a(l) = map1 ' a element of map2a containing indexes to map1a !
                     Else
                        map1a(l) = map1 ' a element of map2a containing indexes to map1a !
                     End If
                     l = l - 1
                     k = 1
                     If iq > j Then
                        If weLookMap1 Then
                           map1 = map1a(iq)
                        Else
                           map1 = map2a(iq)
                        End If
                     End If
                  Else
                     Exit Do
                  End If
               Loop
            End If

            If (fLT) Then
               If (weLookMap1) Then
                  map2a(i) = kMap2
               Else
                  map1a(i) = kMap2
               End If
               i += 1
               k = 1
            Else
               If k = 0 Then
                  ' iq reaches i0 here, so map1 read from the current map is the index just
                  ' scanned.
                  iq += 1
                  If weLookMap1 Then
                     map1 = map1a(iq)
                  Else
                     map1 = map2a(iq)
                  End If
               Else
                  If weLookMap1 Then
                     map2a(l) = kMap2
                  Else
                     map1a(l) = kMap2
                  End If
                  l -= 1
               End If
            End If

         Next i0
         ' The lower and upper parts are pushed, or finalised when they hold one element, as in
         ' the other overloads.
         m += iq - j + 1

         If (iq = j) Then
            map1a(i) = kMap1
         Else
            If (weLookMap1) Then
               If (i > j) Then
                  For i0 = iq To j Step -1
                     map1a(i + i0 - j) = map1a(i0)
                  Next i0
               End If
            Else
               For i0 = iq To j Step -1
                  map1a(i + i0 - j) = map2a(i0)
               Next i0
            End If
         End If
         If (i - j = 1) Then
            If (weLookMap1) Then
               map1a(j) = map2a(j)
            End If
            m += 1
         Else
            If (i > j) Then
               iStack(ahead) = j
               jStack(ahead) = i - 1
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If
         If (ir - l = 1) Then
            If (weLookMap1) Then
               map1a(ir) = map2a(ir)
            End If
            m += 1
         Else
            If (ir > l) Then
               iStack(ahead) = l + 1
               jStack(ahead) = ir
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If

      Loop
      map2a = Nothing
      iStack = Nothing
      jStack = Nothing
      newlyMap1 = Nothing

      Return map1a

   End Function

   ''' <summary>
   ''' Integer specialisation of the same scheme. aValue caches the pivot value, a caches the run's
   ''' last value, and i0Value caches the scanned value, so the comparisons work on locals.
   ''' </summary>
   Private Shared Function DoQuickSort(values() As Integer, descending As Boolean,
                                       rowMin As Integer, rowMax As Integer) As Integer()

      Dim j As Integer, ir As Integer, m As Integer, n As Integer, i As Integer, k As Integer, iq As Integer
      Dim weLookMap1 As Boolean, fLT As Boolean, fGT As Boolean
      Dim a As Integer, l As Integer, map1 As Integer
      Dim stackSize As Integer, iStack() As Integer, jStack() As Integer, newlyMap1() As Boolean
      Dim kMap1 As Integer, kMap2 As Integer
      Dim ahead As Integer, i0 As Integer, count As Integer, _
          aValue As Integer, i0Value As Integer

      Dim map1a() As Integer = Nothing
      Dim map2a() As Integer = Nothing
      InitMaps(values.Length, map1a, map2a, rowMin, rowMax, count)
      If (count = 0) Then Return map1a

      stackSize = count \ 3 + 1
      ReDim iStack(stackSize), jStack(stackSize), newlyMap1(stackSize)
      ahead = 1
      iStack(0) = rowMin
      jStack(0) = rowMax
      newlyMap1(0) = True
      Do While (ahead > 0)
         n += 1
         ahead -= 1
         j = iStack(ahead)
         ir = jStack(ahead)
         weLookMap1 = newlyMap1(ahead)

         If (weLookMap1) Then
            kMap1 = map1a(j)
         Else
            kMap1 = map2a(j)
         End If
         aValue = values(kMap1)

         i = j
         l = ir
         k = 0
         iq = j
         For i0 = j + 1 To ir
            If (weLookMap1) Then
               kMap2 = map1a(i0)
            Else
               kMap2 = map2a(i0)
            End If
            i0Value = values(kMap2)
            If (descending) Then
               ' fLT against aValue decides before-pivot, and fGT later compares the same i0Value
               ' against a.
               fLT = i0Value > aValue
            Else
               fLT = i0Value < aValue
            End If

            If Not fLT Then
               Do While (iq > j)
                  If (descending) Then
                     fGT = i0Value > a
                  Else
                     fGT = i0Value < a
                  End If
                  If fGT Then
                     iq -= 1
                     If (weLookMap1) Then
                        map2a(l) = map1 ' a element of map2a containing indexes to map1a !
                     Else
                        map1a(l) = map1 ' a element of map2a containing indexes to map1a !
                     End If
                     l = l - 1
                     k = 1
                     If iq > j Then
                        If weLookMap1 Then
                           map1 = map1a(iq)
                        Else
                           map1 = map2a(iq)
                        End If
                        ' After a pop, a is refreshed only while the run still has elements; an
                        ' emptied run ends the loop by its condition.
                        a = values(map1)
                     End If
                  Else
                     Exit Do
                  End If
               Loop
            End If

            If (fLT) Then
               If (weLookMap1) Then
                  map2a(i) = kMap2
               Else
                  map1a(i) = kMap2
               End If
               i += 1
               k = 1
            Else
               ' iq has just reached i0, so the run's new last index is kMap2 itself and needs no
               ' lookup in the current map.
               If k = 0 Then
                  iq += 1
                  map1 = kMap2
                  a = values(map1)
               Else
                  If weLookMap1 Then
                     map2a(l) = kMap2
                  Else
                     map1a(l) = kMap2
                  End If
                  l -= 1
               End If
            End If

         Next i0
         m += iq - j + 1

         If (iq = j) Then
            map1a(i) = kMap1
         Else
            If (weLookMap1) Then
               If (i > j) Then
                  For i0 = iq To j Step -1
                     map1a(i + i0 - j) = map1a(i0)
                  Next i0
               End If
            Else
               ' The source here is map2a, which never overlaps map1a, so copying upward from j
               ' gives the same result as the downward loop used when the source is map1a.
               For i0 = j To iq
                  map1a(i + i0 - j) = map2a(i0)
               Next i0
            End If
         End If
         If (i - j = 1) Then
            If (weLookMap1) Then
               map1a(j) = map2a(j)
            End If
            m += 1
         Else
            If (i > j) Then
               iStack(ahead) = j
               jStack(ahead) = i - 1
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If
         If (ir - l = 1) Then
            If (weLookMap1) Then
               map1a(ir) = map2a(ir)
            End If
            m += 1
         Else
            If (ir > l) Then
               iStack(ahead) = l + 1
               jStack(ahead) = ir
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If

      Loop
      map2a = Nothing
      iStack = Nothing
      jStack = Nothing
      newlyMap1 = Nothing

      Return map1a

   End Function

   ''' <summary>
   ''' Single specialisation, matching the Integer one line for line. Comparisons with &gt; and &lt;
   ''' are False whenever a NaN is involved, so a NaN is never put before the pivot and never pops a
   ''' run element.
   ''' </summary>
   Private Shared Function DoQuickSort(values() As Single, descending As Boolean,
                                       rowMin As Integer, rowMax As Integer) As Integer()

      Dim j As Integer, ir As Integer, m As Integer, n As Integer, i As Integer, k As Integer, iq As Integer
      Dim weLookMap1 As Boolean, fLT As Boolean, fGT As Boolean
      Dim a As Single, l As Integer, map1 As Integer
      Dim stackSize As Integer, iStack() As Integer, jStack() As Integer, newlyMap1() As Boolean
      Dim kMap1 As Integer, kMap2 As Integer
      Dim ahead As Integer, i0 As Integer, count As Integer, _
          i0Value As Single
      Dim aValue As Single ' no initialization needed !

      Dim map1a() As Integer = Nothing
      Dim map2a() As Integer = Nothing
      InitMaps(values.Length, map1a, map2a, rowMin, rowMax, count)
      If (count = 0) Then Return map1a

      stackSize = count \ 3 + 1
      ReDim iStack(stackSize), jStack(stackSize), newlyMap1(stackSize)
      ahead = 1
      iStack(0) = rowMin
      jStack(0) = rowMax
      newlyMap1(0) = True
      Do While (ahead > 0)
         n += 1
         ahead -= 1
         j = iStack(ahead)
         ir = jStack(ahead)
         weLookMap1 = newlyMap1(ahead)

         If (weLookMap1) Then
            kMap1 = map1a(j)
         Else
            kMap1 = map2a(j)
         End If
         ' aValue is the pivot value for the whole pass, and a is the run's last value.
         aValue = values(kMap1)

         i = j
         l = ir
         k = 0
         iq = j
         For i0 = j + 1 To ir
            If (weLookMap1) Then
               kMap2 = map1a(i0)
            Else
               kMap2 = map2a(i0)
            End If
            i0Value = values(kMap2)
            If (descending) Then
               fLT = i0Value > aValue
            Else
               fLT = i0Value < aValue
            End If

            If Not fLT Then
               Do While (iq > j)
                  If (descending) Then
                     fGT = i0Value > a
                  Else
                     fGT = i0Value < a
                  End If
                  If fGT Then
                     iq -= 1
                     If (weLookMap1) Then
                        map2a(l) = map1 ' a element of map2a containing indexes to map1a !
                     Else
                        map1a(l) = map1 ' a element of map2a containing indexes to map1a !
                     End If
                     l = l - 1
                     k = 1
                     If iq > j Then
                        If weLookMap1 Then
                           map1 = map1a(iq)
                        Else
                           map1 = map2a(iq)
                        End If
                        a = values(map1)
                     End If
                  Else
                     Exit Do
                  End If
               Loop
            End If

            If (fLT) Then
               If (weLookMap1) Then
                  map2a(i) = kMap2
               Else
                  map1a(i) = kMap2
               End If
               i += 1
               k = 1
            Else
               ' Here iq equals i0, so kMap2 is the index of the run's new last element.
               If k = 0 Then
                  iq += 1
                  map1 = kMap2
                  a = values(map1)
               Else
                  If weLookMap1 Then
                     map2a(l) = kMap2
                  Else
                     map1a(l) = kMap2
                  End If
                  l -= 1
               End If
            End If

         Next i0
         m += iq - j + 1

         If (iq = j) Then
            map1a(i) = kMap1
         Else
            If (weLookMap1) Then
               If (i > j) Then
                  For i0 = iq To j Step -1
                     map1a(i + i0 - j) = map1a(i0)
                  Next i0
               End If
            Else
               ' Copies pivot and run from map2a into map1a starting at slot i; there is no
               ' overlap, so upward order is fine.
               For i0 = j To iq
                  map1a(i + i0 - j) = map2a(i0)
               Next i0
            End If
         End If
         If (i - j = 1) Then
            If (weLookMap1) Then
               map1a(j) = map2a(j)
            End If
            m += 1
         Else
            If (i > j) Then
               iStack(ahead) = j
               jStack(ahead) = i - 1
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If
         If (ir - l = 1) Then
            If (weLookMap1) Then
               map1a(ir) = map2a(ir)
            End If
            m += 1
         Else
            If (ir > l) Then
               iStack(ahead) = l + 1
               jStack(ahead) = ir
               newlyMap1(ahead) = Not weLookMap1
               ahead += 1
            End If
         End If

      Loop
      map2a = Nothing
      iStack = Nothing
      jStack = Nothing
      newlyMap1 = Nothing

      Return map1a

   End Function

   ''' <summary>
   ''' Returns the first failed check as an exception and throws nothing; GetMap throws it, and
   ''' Nothing means the arguments can be used. count is ByRef: a negative count is replaced by the
   ''' length from startIndex to the end, so length 10, startIndex 3 and count -1 give 7.
   ''' </summary>
   Private Shared Function TestGetMapArguments(values As Object, descending As Boolean, startIndex As Integer, _
                                               ByRef count As Integer, Optional testComparer As Boolean = False, _
                                               Optional comparer As IComparer = Nothing) As Exception

      Dim array1 As Array = Nothing, ex As Exception = Nothing

      ' The default for count is resolved before the checks, and only when values is an array, so
      ' the later range tests see the final count.
      If values IsNot Nothing AndAlso values.GetType.IsArray Then
         array1 = CType(values, Array)
         If (count < 0) Then count = array1.Length - startIndex
      End If

      If values Is Nothing Then
         ex = New ArgumentNullException("values")
      ElseIf Not values.GetType.IsArray Then
         ex = New ArgumentException("Not an array.", "values")
      ElseIf (array1.Rank <> 1) Then
         ex = New ArgumentException("Invalid ranks count.", "values")
      ElseIf (startIndex < 0) Then
         ex = New ArgumentOutOfRangeException("startIndex")
      ElseIf (startIndex >= array1.Length) AndAlso (count > 0) Then
         ex = New ArgumentOutOfRangeException("startIndex")
      ElseIf (startIndex + count > array1.Length) Then
         ex = New ArgumentOutOfRangeException("count")
      ElseIf Not (testComparer) Then
         If (Arrays.GetElementType(array1).GetInterface("IComparable") Is Nothing) Then
            ex = New ArgumentException("Not comparable value type.", "values")
         End If
      ElseIf (comparer Is Nothing) Then
         ex = New ArgumentNullException("comparer")
      End If

      Return ex

   End Function

   ''' <summary>
   ''' Dispatches on the exact runtime array type. Integer(), String() and Single() have dedicated
   ''' overloads, and any other one-dimensional array goes to the IComparable overload. The result
   ''' has values.Length entries, holds map(newPosition) = oldIndex inside
   ''' startIndex..startIndex+count-1, and is identity elsewhere.
   ''' </summary>
   Public Shared Function GetMap(values As Object, _
                                 Optional descending As Boolean = False, _
                                 Optional startIndex As Integer = 0, _
                                 Optional count As Integer = -1) As Integer()
      Dim ex As Exception

      ' count goes in ByRef, so afterwards it holds the resolved length used for rowMax =
      ' startIndex + count - 1.
      ex = TestGetMapArguments(values, descending, startIndex, count)
      If (ex IsNot Nothing) Then Throw ex

      Select Case values.GetType
         Case GetType(Integer())
            Dim values1 As Integer() = CType(values, Integer())
            Return DoQuickSort(values1, descending, _
                               startIndex, startIndex + count - 1)
         Case GetType(String())
            Dim values1 As String() = CType(values, String())
            Return DoQuickSort(values1, descending, _
                               startIndex, startIndex + count - 1)
         Case GetType(Single())
            Dim values1 As Single() = CType(values, Single())
            Return DoQuickSort(values1, descending, _
                               startIndex, startIndex + count - 1)
         Case Else
            'array of comparable value-type
            Dim values1 As Array = CType(values, Array)
            Return DoQuickSort(values1, descending, _
                               startIndex, startIndex + count - 1)
      End Select

   End Function

   ''' <summary>
   ''' Orders by the supplied comparer. The Select Case has only an Else branch, so every array type
   ''' takes the IComparer overload of DoQuickSort.
   ''' </summary>
   Public Shared Function GetMap(values As Object, comparer As IComparer,
                                 Optional descending As Boolean = False,
                                 Optional startIndex As Integer = 0,
                                 Optional count As Integer = -1) As Integer()
      Dim ex As Exception

      ex = TestGetMapArguments(values, descending, startIndex, count, True, comparer)
      If (ex IsNot Nothing) Then Throw ex

      Select Case values.GetType
         Case Else
            'array of object
            Dim values1 As Array = CType(values, Array)
            ' rowMax is startIndex + count - 1 with the count resolved by TestGetMapArguments.
            Return DoQuickSort(values1, descending, comparer, _
                               startIndex, startIndex + count - 1)
      End Select

   End Function

   ''' <summary>
   ''' Orders strings with StrComp and the given CompareMethod rather than the string operators.
   ''' </summary>
   Public Shared Function GetMap(values() As String,
                                 method As CompareMethod,
                                 Optional descending As Boolean = False,
                                 Optional startIndex As Integer = 0, _
                                 Optional count As Integer = -1) As Integer()
      Dim ex As Exception

      ex = TestGetMapArguments(values, descending, startIndex, count)
      If (ex IsNot Nothing) Then Throw ex

      Return DoQuickSort(values, descending, method, _
                         startIndex, startIndex + count - 1)

   End Function

#End Region

   ' mapValues - old2newMap: values[map[]]  <-> new2oldMap: values[]
   ' map2(map1(map1(c(1,2,3,4,0)))) = map1(map2(map2(c(1,2,3,4,0)))) = c(0,1,2,3,4)
   ' setArray1 = setArray2(map2())

   Public Shared Function ReverseMap(map() As Integer, _
                                     Optional ByRef changes As Integer = 0) As Integer()

      ' Inverts a permutation by setting map2(map(i)) = i, which turns a new-to-old map into
      ' old-to-new or back. changes counts positions where map(i) differs from i, so map (2,0,1)
      ' gives (1,2,0) with changes 3. An entry outside 0..Length-1 makes map2(i0) throw, and a
      ' repeated entry leaves some slot at 0.
      Dim i0 As Integer, i As Integer, map2() As Integer

      If map Is Nothing Then
         Throw New ArgumentNullException("map")
      End If

      changes = 0
      ReDim map2(0 To map.Length - 1)
      For i = 0 To map.Length - 1
         i0 = map(i)
         If (i <> i0) Then changes += 1
         map2(i0) = i
      Next

      Return map2

   End Function

   ''' <summary>
   ''' Returns an exception rather than throwing, like TestGetMapArguments. It checks only shapes
   ''' and lengths, not whether map is a permutation, so an out-of-range entry fails only later when
   ''' MapValues indexes with it.
   ''' </summary>
   Private Shared Function TestMapValuesArguments(values As Object, map() As Integer) As Exception
      Dim ex As Exception = Nothing, array1 As Array

      If (values Is Nothing) Then
         ex = New ArgumentNullException("values")
      ElseIf (map Is Nothing) Then
         ex = New ArgumentNullException("map")
      ElseIf Not values.GetType.IsArray Then
         ex = New ArgumentException("Not an array.", "values")
      Else
         array1 = CType(values, Array)
         If (array1.Rank <> 1) Then
            ex = New ArgumentException("Invalid array rank (<> 1).", "values")
         ElseIf (array1.Length <> map.Length) Then
            ex = New ArgumentException("Invalid map length (<> values.Length).")
         End If
      End If

      Return ex

   End Function

   ''' <summary>
   ''' Builds a new array of itemType. With new2oldMap True it gathers, tmp(i) = values(map(i)),
   ''' which is the form GetMap returns. With False it scatters, tmp(map(i)) = values(i), for a map
   ''' from ReverseMap. Values (b,c,a) with map (2,0,1) give (a,b,c) by gathering, and the reversed
   ''' map (1,2,0) with new2oldMap False gives the same.
   ''' </summary>
   Public Shared Function MapValues(values As Array, map() As Integer, itemType As Type, Optional new2oldMap As Boolean = True) As Array
      Dim ex As Exception, i0 As Integer, i1 As Integer, tmp As Array, i As Integer

      ex = TestMapValuesArguments(values, map)
      If (ex IsNot Nothing) Then Throw ex

      ' itemType sets the element type of the result, so each value must be storable in it or
      ' SetValue fails.
      tmp = Array.CreateInstance(itemType, values.Length)
      For i = 0 To values.Length - 1
         If new2oldMap Then
            i0 = i
            i1 = map(i)
         Else
            i1 = i
            i0 = map(i)
         End If
         tmp.SetValue(values.GetValue(i1), i0)
      Next

      Return tmp

   End Function

   ''' <summary>
   ''' Typed form of the Array overload for String(), using direct indexing instead of GetValue and
   ''' SetValue.
   ''' </summary>
   Public Shared Function MapValues(values() As String, map() As Integer, Optional new2oldMap As Boolean = True) As String()
      Dim ex As Exception, i0 As Integer, i1 As Integer, tmp() As String, i As Integer

      ex = TestMapValuesArguments(values, map)
      If (ex IsNot Nothing) Then Throw ex

      ReDim tmp(0 To values.Length - 1)
      For i = 0 To values.Length - 1
         If new2oldMap Then
            i0 = i
            i1 = map(i)
         Else
            i1 = i
            i0 = map(i)
         End If
         tmp(i0) = values(i1)
      Next

      Return tmp

   End Function

   ''' <summary>
   ''' Typed form for Integer(), with the same gather or scatter choice.
   ''' </summary>
   Public Shared Function MapValues(values() As Integer, map() As Integer, Optional new2oldMap As Boolean = True) As Integer()
      Dim ex As Exception, i0 As Integer, i1 As Integer, tmp() As Integer, i As Integer

      ex = TestMapValuesArguments(values, map)
      If (ex IsNot Nothing) Then Throw ex

      ReDim tmp(0 To values.Length - 1)
      For i = 0 To values.Length - 1
         If new2oldMap Then
            i0 = i
            i1 = map(i)
         Else
            i1 = i
            i0 = map(i)
         End If
         tmp(i0) = values(i1)
      Next

      Return tmp

   End Function

   ''' <summary>
   ''' Typed form for Single(), with the same gather or scatter choice.
   ''' </summary>
   Public Shared Function MapValues(values() As Single, map() As Integer, Optional new2oldMap As Boolean = True) As Single()
      Dim ex As Exception, i0 As Integer, i1 As Integer, tmp() As Single, i As Integer

      ex = TestMapValuesArguments(values, map)
      If (ex IsNot Nothing) Then Throw ex

      ReDim tmp(0 To values.Length - 1)
      For i = 0 To values.Length - 1
         If new2oldMap Then
            i0 = i
            i1 = map(i)
         Else
            i1 = i
            i0 = map(i)
         End If
         tmp(i0) = values(i1)
      Next

      Return tmp

   End Function

   ''' <summary>
   ''' Returns a sorted copy and leaves values unchanged. new2oldIndex receives the GetMap result,
   ''' so other arrays aligned with values can be reordered the same way with MapValues.
   ''' </summary>
   Public Shared Function Sort(values As Array, itemType As Type, _
                               Optional descending As Boolean = False, _
                               Optional startIndex As Integer = 0, _
                               Optional count As Integer = -1, _
                               Optional ByRef new2oldIndex() As Integer = Nothing _
                               ) As Array

      Dim map() As Integer, tmp As Array

      ' MapValues runs with its default new2oldMap = True, the direction GetMap produces. Elements
      ' outside the range keep their positions because the map is identity there.
      map = GetMap(values, descending, startIndex, count)
      tmp = MapValues(values, map, itemType)
      new2oldIndex = map
      Return tmp

   End Function

   ''' <summary>
   ''' Same chain, ordered by the given comparer. itemType sets the element type of the returned
   ''' copy.
   ''' </summary>
   Public Shared Function Sort(values As Array, comparer As IComparer, itemType As Type, _
                               Optional descending As Boolean = False, _
                               Optional startIndex As Integer = 0, _
                               Optional count As Integer = -1, _
                               Optional ByRef new2oldIndex() As Integer = Nothing _
                               ) As Array

      Dim map() As Integer, tmp As Array

      map = GetMap(values, comparer, descending, startIndex, count)
      tmp = MapValues(values, map, itemType)
      new2oldIndex = map
      Return tmp

   End Function

   ''' <summary>
   ''' Same chain for String(): map from GetMap, typed MapValues copy, map returned through
   ''' new2oldIndex.
   ''' </summary>
   Public Shared Function Sort(values() As String,
                               Optional descending As Boolean = False, _
                               Optional startIndex As Integer = 0, _
                               Optional count As Integer = -1, _
                               Optional ByRef new2oldIndex() As Integer = Nothing _
                               ) As String()

      Dim map() As Integer, tmp() As String

      map = GetMap(values, descending, startIndex, count)
      tmp = MapValues(values, map)
      new2oldIndex = map
      Return tmp

   End Function

   ''' <summary>
   ''' Same chain using StrComp with method for the comparisons.
   ''' </summary>
   Public Shared Function Sort(values() As String, method As CompareMethod, _
                                    Optional descending As Boolean = False, _
                                    Optional startIndex As Integer = 0, _
                                    Optional count As Integer = -1, _
                                    Optional ByRef new2oldIndex() As Integer = Nothing _
                                    ) As String()

      Dim map() As Integer, tmp() As String

      map = GetMap(values, method, descending, startIndex, count)
      tmp = MapValues(values, map)
      new2oldIndex = map
      Return tmp

   End Function

   ''' <summary>
   ''' Same chain for Integer().
   ''' </summary>
   Public Shared Function Sort(values() As Integer, _
                               Optional descending As Boolean = False, _
                               Optional startIndex As Integer = 0, _
                               Optional count As Integer = -1, _
                               Optional ByRef new2oldIndex() As Integer = Nothing _
                               ) As Integer()

      Dim map() As Integer, tmp() As Integer

      map = GetMap(values, descending, startIndex, count)
      tmp = MapValues(values, map)
      new2oldIndex = map
      Return tmp

   End Function

   ''' <summary>
   ''' Same chain for Single().
   ''' </summary>
   Public Shared Function Sort(values() As Single, _
                               Optional descending As Boolean = False, _
                               Optional startIndex As Integer = 0, _
                               Optional count As Integer = -1, _
                               Optional ByRef new2oldIndex() As Integer = Nothing _
                               ) As Single()

      Dim map() As Integer, tmp() As Single

      map = GetMap(values, descending, startIndex, count)
      tmp = MapValues(values, map)
      new2oldIndex = map
      Return tmp

   End Function

   ''' <summary>
   ''' Sorts strings(startIndex .. startIndex+count-1) in place by insertion, using the string
   ''' operators, and returns no map.
   ''' </summary>
   Public Shared Sub SortStrings2(strings() As String, _
                                  Optional descending As Boolean = False, _
                                  Optional startIndex As Integer = 0, _
                                  Optional count As Integer = -1)

      Dim i As Integer, j As Integer, tmp As String, k As Integer
      Dim fLT As Boolean

      ' The checks form one chain. startIndex must point inside the array even when count is 0, so
      ' an empty array always throws. A negative count is replaced by the rest of the array and
      ' skips the bound check, which that value cannot fail.
      If (strings Is Nothing) Then
         Throw New ArgumentNullException("string")
      ElseIf Not (startIndex >= 0 AndAlso startIndex < strings.Length) Then
         Throw New ArgumentOutOfRangeException("startIndex")
      ElseIf (count < 0) Then
         count = strings.Length - startIndex
      ElseIf (startIndex + count > strings.Length) Then
         Throw New ArgumentOutOfRangeException("startIndex+count")
      End If

      ' Each element at i is inserted into the already sorted part startIndex..i-1. j walks left
      ' while strings(i) must come before strings(j), and the slot after where it stops receives
      ' the element.
      For i = startIndex + 1 To startIndex + count - 1
         j = i - 1
         Do While (j >= startIndex)
            ' Xor descending flips the test. In ascending order an equal string stops the walk, so
            ' equal elements keep their order. In descending order an equal string is passed over,
            ' so the element moves ahead of it.
            fLT = (strings(i) >= strings(j)) Xor descending
            If fLT Then Exit Do
            j -= 1
         Loop
         j += 1
         If (j <> i) Then
            ' tmp must be taken before the shift, which overwrites strings(i). For (b,c,a) at i =
            ' 2, j walks to -1, c and b shift right, and a goes to 0, giving (a,b,c).
            tmp = strings(i)
            For k = i To j + 1 Step -1
               strings(k) = strings(k - 1)
            Next
            strings(j) = tmp
         End If
      Next

   End Sub

End Class
