/*
 * Pairs a supervised state with an integer lower and upper limit.
 */
namespace AxisInterface
{
  public class AxisSupervisedTriggers
  {
    public SupervisedState State { get; set; }
    public int LowerLimit { get; set; }
    public int UpperLimit { get; set; }
  }
}
