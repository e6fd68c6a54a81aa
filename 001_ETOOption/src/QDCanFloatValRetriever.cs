using System.Collections.Concurrent;

partial class QDCanFloatValRetriever : FloatValRetriever
{
  protected QdCan pQdCan;
  /// <summary>
  /// It has the same addressing fields as the long retriever, but no type code.
  /// </summary>
  protected int mNode, mIndex, mSubindex;
}
