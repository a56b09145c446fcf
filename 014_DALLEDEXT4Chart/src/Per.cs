/// <summary>
/// Period a limit applies to.
/// </summary>
public enum Per
{
  Hour,
  Day,
  Ever
}
