using System.Collections.Concurrent;

partial class QDCanLongValRetriever : LongValRetriever
{
  protected QdCan pQdCan;
  /// <summary>
  /// Unlike the float retriever, the long variant also keeps a type code in mType.
  /// </summary>
  protected int mNode, mIndex, mSubindex, mType;
}
