/// <summary>
/// Three periods, Hour, Day and Ever, declared outside any namespace.
/// </summary>
internal enum Per
{
  Hour,
  Day,
  Ever
}
