/*
 * Bundles a group's rows with its start position and height; Empty is one shared instance with no
 * rows and -1 for both numbers.
 */
namespace DALLEDEX.T4Grid.GridData
{
	class GroupRowInfo
	{
		public readonly IDataRow[] GroupRows;
		public int GroupStartPosition;
		public int GroupHeight;


		public static GroupRowInfo Empty
		{
			get
			{
				return mEmpty;
			}
		}

		public GroupRowInfo(IDataRow[] rows, int groupstart, int groupheight)
		{
			GroupRows = rows;
			GroupStartPosition = groupstart;
			GroupHeight = groupheight;
		}

		static GroupRowInfo mEmpty = new GroupRowInfo(new IDataRow[0], -1, -1);
	}
}
