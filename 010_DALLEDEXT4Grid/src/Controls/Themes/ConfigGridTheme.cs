/*
 * Holds the colour set for a config grid as public, writable fields with built-in defaults.
 * Callers can take the defaults with the parameterless constructor, pass eleven colours to the
 * other constructor, or change fields afterwards. A lazily created shared instance is available
 * through Default.
 */
namespace DALLEDEX.T4Grid.Controls.Themes
{
  public class ConfigGridTheme
  {
    public System.Drawing.Color BackColor = System.Drawing.Color.White;
    public System.Drawing.Color ForeColor = System.Drawing.Color.Black;

    public System.Drawing.Color HeaderBackColor = System.Drawing.SystemColors.Control;
    public System.Drawing.Color HeaderForeColor = System.Drawing.Color.Black;
    /// <summary>
    /// The eleven-argument constructor does not set this field, so it keeps this grey.
    /// </summary>
    public System.Drawing.Color HeaderLineColor = System.Drawing.Color.FromArgb(160, 160, 160);

    public System.Drawing.Color RowBackColor = System.Drawing.Color.White;
    public System.Drawing.Color RowForeColor = System.Drawing.Color.Black;

    public System.Drawing.Color GroupHeaderBackColor = System.Drawing.SystemColors.Control;
    public System.Drawing.Color GroupHeaderForeColor = System.Drawing.Color.Black;

    public System.Drawing.Color RowSelectedBackColor = System.Drawing.Color.LightGray;


    public System.Drawing.Color AppWorkspace = System.Drawing.SystemColors.AppWorkspace;
    public System.Drawing.Color LineColor = System.Drawing.SystemColors.Control;


    public ConfigGridTheme()
    {

    }

    /// <summary>
    /// Arguments come in this order, which differs from the field declarations: row back, row
    /// selected back and row fore come before the header colours.
    /// </summary>
    public ConfigGridTheme(
      System.Drawing.Color backcolor,
      System.Drawing.Color forecolor,
      System.Drawing.Color rowbackcolor,
      System.Drawing.Color rowselectedbackcolor,
      System.Drawing.Color rowforecolor,
      System.Drawing.Color headerbackcolor,
      System.Drawing.Color headerforecolor,
      System.Drawing.Color groupheaderbackcolor,
      System.Drawing.Color groupheaderforecolor,
      System.Drawing.Color appworkspace,
      System.Drawing.Color linecolor)
    {
      this.BackColor = backcolor;
      this.ForeColor = forecolor;
      this.RowBackColor = rowbackcolor;
      this.RowSelectedBackColor = rowselectedbackcolor;
      this.RowForeColor = rowforecolor;
      this.HeaderBackColor = headerbackcolor;
      this.HeaderForeColor = headerforecolor;
      this.GroupHeaderBackColor = groupheaderbackcolor;
      this.GroupHeaderForeColor = groupheaderforecolor;
      this.AppWorkspace = appworkspace;
      this.LineColor = linecolor;
    }

    #region Default

    /// <summary>
    /// Created on the first read of Default and returned on every later read. Because the fields
    /// are public, changing a field on Default changes it for every caller that uses Default.
    /// </summary>
    static ConfigGridTheme mDefaultTheme = null;
    public static ConfigGridTheme Default
    {
      get
      {
        if (mDefaultTheme == null)
        {
          mDefaultTheme = new ConfigGridTheme();
        }
        return mDefaultTheme;
      }
    }

    #endregion
  }
}
