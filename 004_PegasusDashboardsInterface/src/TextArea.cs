/*
 * A text block made of lines, each serialized as a Line element.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class TextArea {
    public List<TextLine> Lines;
  }
}
