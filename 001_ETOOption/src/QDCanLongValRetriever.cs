using System.Collections.Concurrent;

partial class QDCanLongValRetriever : LongValRetriever
{
  protected QdCan pQdCan;
  /// <summary>
  /// Unlike the float retriever, the long variant also keeps a type code in mType.
  /// </summary>
  protected int mNode, mIndex, mSubindex, mType;

  /// <summary>
  /// Reads the node's object as an integer of type mType into the grabber's slot.
  /// </summary>
  public override unsafe bool TransferData() {
      bool retVal;
      int value = 0;

      if ( !Operational ) {
          return (false);
      }

      if ( TurnedOff ) {
          return (false);
      }

      retVal = pQdCan.GetSDO(mIndex, mSubindex, mType, mNode, &value) == 0;
      TurnedOff = retVal;
      if (setMethod != null) {
          setMethod( index, value, retVal );
      }
      return ( retVal );
  }
}
