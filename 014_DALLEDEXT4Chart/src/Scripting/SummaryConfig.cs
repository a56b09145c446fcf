/*
 * Builds summary text for one data index from a label format and a list of value references. The
 * label's "{?}" placeholders are first renumbered in order, so "{?}" becomes "{0}", "{1}" and so
 * on, and are then filled with the values read at that index. A formatting failure returns
 * "Error".
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace DALLEDEX.T4Chart.Scripting
{

	internal class SummaryConfig
	{
		/// <summary>
		/// A blank label with no values, so its summary text is an empty string.
		/// </summary>
		public static readonly SummaryConfig Empty = new SummaryConfig(new Value(""), null);
		private ValueRef mLabel;
		private List<ValueRef> mValues;

		public SummaryConfig(ValueRef label, List<ValueRef> values )
		{
			mLabel = label;
			// A null list becomes an empty one, so Values and GetSummaryText never see null.
			if (values == null)
				values = new List<ValueRef>();
			mValues = values;
		}

		public ValueRef Label
		{
			get { return mLabel; }
		}
		public IList<ValueRef> Values
		{
			get { return mValues.AsReadOnly(); }
		}
		/// <summary>
		/// Reads every value at the given index, then formats the label with them; an exception is
		/// logged and yields "Error".
		/// </summary>
		public string GetSummaryText(int index)
		{
			List<Object> args = new List<object>();
			for (int i = 0; i < mValues.Count; i++)
			{
				object valRef = mValues[i].GetValue(index);
				args.Add(valRef);
			}
			try
			{
				string format = (string)mLabel.GetValue(index);
				int fields;
				format = RewriteFormatString(format, out fields);
				// Missing arguments are padded with empty strings, so a label with more
				// placeholders than values still formats.
				while (args.Count < fields)
				{
					args.Add("");
				}
				string result = String.Format(format, args.ToArray());
				return result;
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("SummaryConfig.GetSummary(), Error formatting summary text: {0}", e);
				
			}
			return "Error";
		}
		/// <summary>
		/// Rewrites each "{?}" placeholder to its match number and keeps any alignment and format
		/// part; fields returns the number of matches, or 0 when the input is returned unchanged.
		/// </summary>
		private string RewriteFormatString(string input, out int fields)
		{
			// The question mark may have spaces around it, and the placeholder may carry an
			// optional ",width" and an optional ":format" part.
			Regex repregex = new Regex(@"\{(\s*\?\s*)(,\s*-?\d+)?\s*(:.+?)?\}");
			MatchCollection matches = repregex.Matches(input);
			if (matches.Count == 0)
			{
				fields = 0;
				return input;
			}
			StringBuilder sb = new StringBuilder();
			int lastindex = 0;
			for (int i = 0; i < matches.Count; i++)
			{
				Match m = matches[i];
				if (m.Groups.Count > 1) // has formater
				{
					Group g = m.Groups[1]; // group 0 is the full match, 1 is the placeholder start
					// Only the question mark and its spaces are replaced. Example: "High {?} Low
					// {?:F2}" becomes "High {0} Low {1:F2}" with fields = 2.
					sb.Append(input.Substring(lastindex, g.Index - lastindex));
					sb.Append(i);
					sb.Append(input.Substring(g.Index + g.Length, m.Length - (g.Index - m.Index) - g.Length));
				}
				else // does not have formater
				{
					sb.Append(input.Substring(lastindex, m.Index - lastindex))	;
					sb.Append(m.Value);
				}
				lastindex = m.Index + m.Length;
			}
			// Copies the text after the last placeholder, if there is any.
			if (lastindex <= input.Length - 1)
			{
				sb.Append(input.Substring(lastindex, input.Length - lastindex));
			}
			fields = matches.Count;
			return sb.ToString();
		}
	}
}
