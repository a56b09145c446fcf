namespace DALLEDEX.T4Spreader.Defintion {
	using System;
	using System.Collections;
	using System.Linq;
	using System.Reflection;

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field,
		AllowMultiple = false, Inherited = true)]
	public class SpreadChangeAttribute : Attribute {
		/// <summary>
		/// The change kind reported when this member differs.
		/// </summary>
		public SpreadChange Change { get; private set; }
		/// <summary>
		/// When set, nested objects and list elements are compared member by member instead of with
		/// Equals.
		/// </summary>
		public bool ApplyRecursively { get; set; }

		public SpreadChangeAttribute(SpreadChange chg) {
			this.Change = chg;
		}

		// Compares two objects of the same type, looking for properties / fields marked as relevant to 
		// a SpreadChange
		public static SpreadChange CompareForChange(object a, object b) {
			// Result is a flag union: every differing member ORs in its change, so several kinds
			// can be reported at once.
			var lchgRes = SpreadChange.None;

			// Fetch the members on which a SpreadChangeAttribute is applied
			var lenm = from mi in a.GetType().GetMembers()
				where Attribute.IsDefined(mi, typeof(SpreadChangeAttribute))
				select mi;

			// Members come from the runtime type of a only; b is assumed to be the same type,
			// otherwise GetValue throws.
			foreach (var lm1 in lenm) {
				var larAttr = Attribute.GetCustomAttribute(lm1, typeof(SpreadChangeAttribute), true) as SpreadChangeAttribute;
				if (larAttr != null) {
					object lvalA = null, lvalB = null;
					if (lm1 is FieldInfo) {
						// Get the field info and invoke on the models
						lvalA = ((FieldInfo)lm1).GetValue(a);
						lvalB = ((FieldInfo)lm1).GetValue(b);
					} else if (lm1 is PropertyInfo) {
						// Get the property info and invoke on the models
						lvalA = ((PropertyInfo)lm1).GetValue(a, null);
						lvalB = ((PropertyInfo)lm1).GetValue(b, null);
					}

					// If both values are null, not a change; if only one is, it is a change
					if (lvalA == null || lvalB == null) {
						// Reference inequality is enough here because exactly one side is null.
						if (lvalA != lvalB) lchgRes |= larAttr.Change;
					} else {
						// Compare the values using the Attribute definition
						if (larAttr.ApplyRecursively) {
							// If the value is enumerable, use a secondary collection enumeration with an array list to 
							// traverse elements
							if (lvalA is IEnumerable) {
								var llstA = new ArrayList();
								foreach (var o in (IEnumerable) lvalA) llstA.Add(o);

								var llstB = new ArrayList();
								foreach (var o in (IEnumerable) lvalB) llstB.Add(o);

								// Lists are compared position by position, so reordering equal
								// items is reported as a change; a count mismatch reports this
								// member's own change without looking inside.
								if (llstA.Count == llstB.Count) {
									for (var i = 0; i < llstA.Count; i++) {
										object litA = llstA[i], litB = llstB[i];
										if (litA == null || litB == null) {
											if (litA != litB) lchgRes |= larAttr.Change;
										} else if (!litA.GetType().GetMembers().Any(lmi => Attribute.IsDefined(lmi, typeof(SpreadChangeAttribute)))) {
											// Items without marked members are compared with Equals
											if (!litA.Equals(litB)) lchgRes |= larAttr.Change;
										} else {
											lchgRes |= CompareForChange(litA, litB);
										}
									}
								} else {
									// Easiest result is to return the original change value just because these lists don't match up
									// in count
									lchgRes |= larAttr.Change;
								}
							} else {
								// Compare the nested values recursively, gather result
								lchgRes |= CompareForChange(lvalA, lvalB);
							}
						} else {
							// Simple equality is good enough
							if (!lvalA.Equals(lvalB)) lchgRes |= larAttr.Change;
						}
					}
				} else {
					// Only reached if the attribute lookup returns null despite IsDefined
					// matching.
					Tracing.ErrorTrace("SpreadChangeAttribute.CompareForChange(), Invalid SpreadChangeAttribute application on member.");
				}
			}

			return lchgRes;
		}

	}
}
