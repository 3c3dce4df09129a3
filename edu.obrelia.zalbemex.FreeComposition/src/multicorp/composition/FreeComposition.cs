/*
 * Composition model whose hydrogen sulfide gas content and oxygen water-spec parameters are kept
 * mutually exclusive. Whenever one of them changes, the listener callback dispatches to a
 * reduction method. If the changed value is positive, that method writes zero into the other
 * parameter.
 */
using edu.obrelia.zalbemex.modeling.basemodel;
using edu.obrelia.zalbemex.modeling.globalresources;
using edu.obrelia.zalbemex.modeling.observer;
using edu.obrelia.zalbemex.modeling.param;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace edu.obrelia.zalbemex.multicorp.composition {

	 [Serializable]
    public class FreeComposition : CompositionModel, ParameterValueChangeListener {

    public FreeComposition() : base() {
        this.mModelName = NameList.MODEL_NAME_FREE_COMPOSITION;
    }

    /// <summary>
    /// Names are matched case-sensitively, because the text-compare flag is false; changes to any
    /// other parameter are ignored.
    /// </summary>
    public void onParamValueChanged(ref AbstractParameter sender) {

      AbstractParameter obj = sender;
      string paramName = obj.ParamName;

      if (Operators.CompareString(paramName, NameList.H2S_GAS_CONTENT, false) == 0)
        this.chooseH2SReduction();
      else if (Operators.CompareString(paramName, NameList.WATER_SPEC_O2, false) == 0)
        this.chooseO2Reduction();
    }

    public override void calculating() {
      base.calculating();
    }

    /// <summary>
    /// Example: H2S content 5 forces the O2 spec to 0, while an H2S value of 0 or less leaves the
    /// O2 spec untouched.
    /// </summary>
    public void chooseH2SReduction() {
      Parameter parameter = (Parameter)this.getParameter(NameList.H2S_GAS_CONTENT);

      // If zeroing the other parameter calls back into this listener, the zero value returns here
      // early, so the two methods cannot keep triggering each other.
      if (parameter.getDoubleValue() <= 0.0) return;

      this.getParameter(NameList.WATER_SPEC_O2).setValue((object)0, true, true, false, false);
    }

    public void chooseO2Reduction() {
      Parameter parameter = (Parameter)this.getParameter(NameList.WATER_SPEC_O2);

      if (parameter.getDoubleValue() <= 0.0) return;

      this.getParameter(NameList.H2S_GAS_CONTENT).setValue((object)0, true, true, false, false);
    }

    /// <summary>
    /// Returns a new model that has only the corrosion case attached. It uses this model's case
    /// when corrCase is null, otherwise the supplied case.
    /// </summary>
    public override AbstractModel newClone(ref AbstractModel corrCase) {
      FreeComposition freeComposition = new FreeComposition();

      if (corrCase == null) {
        AggregateModel local = this.getCorrosionCase();
        freeComposition.setCorrosionCase(ref local);
      }
      else {
        AggregateModel aggregateModel = (AggregateModel)corrCase;
        ref AggregateModel local = ref aggregateModel;
        freeComposition.setCorrosionCase(ref local);
        // Passes back any replacement that setCorrosionCase made through its ref argument to the
        // caller.
        corrCase = (AbstractModel)aggregateModel;
      }
      return (AbstractModel)freeComposition;
    }

    public override string getDescId() { return NameList.FREE_COMPOSITION_DESC; }
  }
}
