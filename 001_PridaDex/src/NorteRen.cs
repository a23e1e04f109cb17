using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

namespace PridaDex {
  /// <summary>
  /// The main NorteRen component.
  /// </summary>
  /// <remarks>
  /// Should be put on one of the Windows Form.
  /// To have a complete control over exception handling process, please subscribe to its events
  /// </remarks>
  [ToolboxBitmap(typeof(NorteRen))]
  public class NorteRen : Component {
    /// <summary>
    /// AttachedFilesRequest event handler delegate
    /// </summary>
    public delegate void OnAttachedFilesRequest(Exception Error, NorteRenOptions Options, StringList AttachedFiles);
    /// <summary>
    /// CustomButtonClickNotify event handler delegate
    /// </summary>
    public delegate void OnCustomButtonClickNotify(Exception Error, NorteRenOptions Options, ref bool CloseDialog);
    /// <summary>
    /// CustomDataRequest event handler delegate
    /// </summary>
    public delegate void OnCustomDataRequest(Exception Error, NorteRenOptions Options, FieldList DataFields);
    /// <summary>
    /// CustomWebFieldsRequest event handler delegate
    /// </summary>
    public delegate void OnCustomWebFieldsRequest(Exception Error, NorteRenOptions Options, FieldList WebFields);
    /// <summary>
    /// ExceptionActionNotify event handler delegate
    /// </summary>
    public delegate void OnExceptionActionNotify(Exception Error, NorteRenOptions Options, EurekaActionType Action, ref bool Execute);
    /// <summary>
    /// ExceptionErrorNotify event handler delegate
    /// </summary>
    public delegate void OnExceptionErrorNotify(Exception Error, NorteRenOptions Options, EurekaActionType Action, ref bool Retry);
    /// <summary>
    /// ExceptionNotify event handler delegate
    /// </summary>
    public delegate void OnExceptionNotify(Exception Error, NorteRenOptions Options, ref bool Handled);
    /// <summary>
    /// ExceptionNotify Event: Called before processing an exception
    /// </summary>
    public event OnExceptionNotify ExceptionNotify;
    /// <summary>
    /// ExceptionActionNotify Event: Called before executing an action connected to the exception
    /// </summary>
    public event OnExceptionActionNotify ExceptionActionNotify;
    /// <summary>
    /// ExceptionErrorNotify Event: Called if error occurs when executing an action connected to the exception
    /// </summary>
    public event OnExceptionErrorNotify ExceptionErrorNotify;
    /// <summary>
    /// CustomButtonClickNotify Event: Called when the user clicked the Custom button in the exception dialog
    /// </summary>
    public event OnCustomButtonClickNotify CustomButtonClickNotify;
    /// <summary>
    /// AttachedFilesRequest Event: Called when the user can't send the exception report, to provide files which will be attached to the exception.log file
    /// </summary>
    public event OnAttachedFilesRequest AttachedFilesRequest;
    /// <summary>
    /// CustomDataRequest Event: Called to provide a custom data field to an exception report
    /// </summary>
    public event OnCustomDataRequest CustomDataRequest;
    /// <summary>
    /// CustomWebFieldsRequest Event: Called to provide a custom web fields to an exception report
    /// </summary>
    public event OnCustomWebFieldsRequest CustomWebFieldsRequest;

    /// <summary>
    /// Events can only be raised inside this class, so ExceptionHandler goes through these
    /// invokers. Several handlers on one event share the ref flag, so the last one to write it
    /// decides.
    /// </summary>
    public void ExceptionNotifyInvoker(Exception Error, NorteRenOptions Options, ref bool Handled) {
      if (ExceptionNotify != null) ExceptionNotify(Error, Options, ref Handled);
    }
    /// <summary>
    /// ExceptionHandler passes Execute as true; setting it false cancels the action.
    /// </summary>
    public void ExceptionActionNotifyInvoker(Exception Error, NorteRenOptions Options, EurekaActionType Action, ref bool Execute) {
      if (ExceptionActionNotify != null) ExceptionActionNotify(Error, Options, Action, ref Execute);
    }
    /// <summary>
    /// ExceptionHandler passes Retry as false; setting it true asks for the action to be retried.
    /// </summary>
    public void ExceptionErrorNotifyInvoker(Exception Error, NorteRenOptions Options, EurekaActionType Action, ref bool Retry) {
      if (ExceptionErrorNotify != null) ExceptionErrorNotify(Error, Options, Action, ref Retry);
    }
    /// <summary>
    /// CloseDialog starts false for each component; any component setting it true closes the
    /// dialog.
    /// </summary>
    public void CustomButtonClickNotifyInvoker(Exception Error, NorteRenOptions Options, ref bool CloseDialog) {
      if (CustomButtonClickNotify != null) CustomButtonClickNotify(Error, Options, ref CloseDialog);
    }
    public void AttachedFilesRequestInvoker(Exception Error, NorteRenOptions Options, StringList AttachedFiles) {
      if (AttachedFilesRequest != null) AttachedFilesRequest(Error, Options, AttachedFiles);
    }
    public void CustomDataRequestInvoker(Exception Error, NorteRenOptions Options, FieldList DataFields) {
      if (CustomDataRequest != null) CustomDataRequest(Error, Options, DataFields);
    }
    public void CustomWebFieldsRequestInvoker(Exception Error, NorteRenOptions Options, FieldList WebFields) {
      if (CustomWebFieldsRequest != null) CustomWebFieldsRequest(Error, Options, WebFields);
    }

    /// <summary>
    /// Every instance adds itself to the static list that ExceptionHandler walks, so handlers on
    /// all live components are called. The constructor and Dispose lock the same list object.
    /// </summary>
    public NorteRen() {
    	lock (ExceptionHandler.NorteRenComponents) {
        ExceptionHandler.NorteRenComponents.Add(this);
    	}
    }

    /// <summary>
    /// Removal here stops a disposed component from receiving notifications; otherwise the static
    /// list would keep it reachable.
    /// </summary>
    protected override void Dispose(bool disposing) {
    	lock (ExceptionHandler.NorteRenComponents) {
        ExceptionHandler.NorteRenComponents.Remove(this);
    	}
      base.Dispose(disposing);
    }
  }
}
