/*
 * Keeps canned responses in a list, giving each new item without an ID a numeric one, and answers
 * whether any response matches a word or keyword by scanning the items in order. Errors inside Add
 * and the searches are reported through Globals.SystemError and become null or false instead of
 * propagating to the caller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SyveLor
{
	public class colCannedResponses : IEnumerable
	{
		private List<clsCannedResponse> List;

		public colCannedResponses()
		{
			List = new List<clsCannedResponse>();
		}

		/// <summary>
		/// List.Sort uses the items' default comparison, so it throws if clsCannedResponse cannot
		/// be compared.
		/// </summary>
		public void Sort()
		{
			List.Sort();
		}

		public IEnumerator GetEnumerator()
		{
			return List.GetEnumerator();
		}

		public clsCannedResponse Add(ref clsCannedResponse ThisItem)
		{
			clsCannedResponse returnValue = default(clsCannedResponse);
			try {
				// An empty ID becomes the current count, e.g. with 3 items stored the new item
				// gets "3".
				if (ThisItem.ID.Length == 0) {
					ThisItem.ID = Conversions.ToString(List.Count);
				}
				// An item List.Contains already finds is not added again but is still returned.
				if (!List.Contains(ThisItem)) {
					List.Add(ThisItem);
				}
				returnValue = ThisItem;
			} catch (Exception ex) {
				ProjectData.SetProjectError(ex);
				string location = "colCannedResponses.Add";
				string msg = "";
				Globals.SystemError(location, ref msg);
				// A null ThisItem fails at the ID check and ends here, so callers get null.
				returnValue = null;
				ProjectData.ClearProjectError();
			}
			return returnValue;
		}

		public int Count {
			get {
				return List.Count;
			}
		}

		public void Clear()
		{
			List.Clear();
		}

		[IndexerName("ContainsWord")]
		public bool this[string Word] {
			get {
				bool returnValue = false;
				try {
					returnValue = false;
					int i = default(int);
					int loopTo = List.Count - 1;
					for (i = 0; i <= loopTo; i++) {
						// Stops at the first item whose word indexer is true; an empty list yields
						// false.
						if (List[i][Word]) {
							returnValue = true;
							break;
						}
					}
				} catch (Exception ex) {
					ProjectData.SetProjectError(ex);
					string location = "colCannedResponses.ContainsWord";
					string msg = "";
					Globals.SystemError(location, ref msg);
					returnValue = false;
					ProjectData.ClearProjectError();
				}
				return returnValue;
			}
		}

		public bool get_ContainsKeyWord(string KeyWord)
		{
			bool returnValue = false;
			try {
				returnValue = false;
				int i = default(int);
				int loopTo = List.Count - 1;
				for (i = 0; i <= loopTo; i++) {
					// Same first-match scan as ContainsWord, but asks each item about keywords.
					if (List[i].get_ContainsKeyword(KeyWord)) {
						returnValue = true;
						break;
					}
				}
			} catch (Exception ex) {
				ProjectData.SetProjectError(ex);
				string location = "colCannedResponses.ContainsWord";
				string msg = "";
				Globals.SystemError(location, ref msg);
				returnValue = false;
				ProjectData.ClearProjectError();
			}
			return returnValue;
		}
	}

}
