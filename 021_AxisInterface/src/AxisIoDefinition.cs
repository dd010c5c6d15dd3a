/*
 * Holds the configuration of one axis IO: its number, type, name, grounded-active polarity, active
 * flag and supervised trigger list.
 */
using IS2000Common.Enums;
using System.Collections.Generic;

namespace AxisInterface
{
  public class AxisIoDefinition
  {
    public bool ActiveStateIsGrounded { get; set; }
    public int IoNumber { get; set; }
    public IOType IoDefinition { get; set; }
    public string Name { get; set; }
    public List<AxisSupervisedTriggers> settings;
    public bool Active { get; set; }

    /// <summary>
    /// Defaults to an unused, inactive IO with an empty, non-null trigger list.
    /// </summary>
    public AxisIoDefinition()
    {
      Name = string.Empty;
      ActiveStateIsGrounded = false;
      IoNumber = 0;
      IoDefinition = IOType.notUsed;
      settings = new List<AxisSupervisedTriggers>();
      Active = false;
    }
  }

}
