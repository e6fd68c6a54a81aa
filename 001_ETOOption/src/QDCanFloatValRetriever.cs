using System.Collections.Concurrent;

partial class QDCanFloatValRetriever : FloatValRetriever
{
  protected QdCan pQdCan;
  /// <summary>
  /// It has the same addressing fields as the long retriever, but no type code.
  /// </summary>
  protected int mNode, mIndex, mSubindex;

  /// <summary>
  /// Reads the node's object as a float into the grabber's slot.
  /// </summary>
  public override unsafe bool TransferData() {
      bool retVal;
      float value = 0;

      if ( !Operational ) {
          return (false);
      }

      if ( TurnedOff ) {
          return (false);
      }

      retVal = pQdCan.GetSDO(mIndex, mSubindex, 6, mNode, &value) == 0;
      TurnedOff = retVal;
      if (setMethod != null) {
          setMethod( index, value, retVal );
      }
      return ( retVal );
  }
}
