/*
 * Declares state only: two indexed float getters, two ints and a combiner.
 */
using System.Collections.Concurrent;


class CombiningIndexedFloatRetriever : FloatValRetriever
{
  protected DelegateGetIndexedFloat getMethod1, getMethod2;
  protected int ch1, ch2;
  protected BinaryFloatCombiner combiner;
}
