using System;

using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UpdateLib
{
	[
	Guid("F3F56269-1D5C-4791-988B-5F25F5E44F2C"),
	ComSourceInterfaces(typeof(IDeviceInformationEvents)),
	ClassInterface(ClassInterfaceType.AutoDual)
	]
	public class DeviceInformation
	{
		//private fields
		[ComVisible(false)]
		private Nit.Pelsario.Comm.Core.Core core;
		[ComVisible(false)]
		private SessionController sc;
		[ComVisible(false)]
		private Session session;
		[ComVisible(false)]
		private DevInfoData devInfo = new DevInfoData();
		[ComVisible(false)]
		private ValidationInfo valInfo;
		[ComVisible(false)]
		private ValidationResult vr = new ValidationResult();

		[
		Guid("39A7F6FC-1A5B-4a28-B9D0-F06FA67C290D")
		]
		public enum DeviceError
		{
			None = 0,
			ConnectionFailed = 1,
			GenericError = 2,
			IncompleteSession = 3,
			Version = 4,
			State = 5,
			ModObj = 6
		}

		[
		Guid("06CE7FE6-B298-46ea-8082-788C65B3A107")
		]
		public delegate void OnDeviceInformationResultEventHandler(DevInfoData DevInfo, ValidationResult ValidationResult, string ErrorCause);
		[DispId(2)]
		public event OnDeviceInformationResultEventHandler OnDeviceInformationResult;

		[DispId(3)]
		public void Identification()
		{
			getInfo(null);
		}

		[DispId(4)]
		public void Validation(ValidationInfo info)
		{
			getInfo(info);
		}

		[DispId(5)]
		public void Close()
		{
			if(sc!=null)
			{
				sc.Close(session);
				sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
				sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
				sc = null;
			}
		}

		/// <summary>
		/// Ask to the device for requested informations
		/// </summary>
		[ComVisible(false)]
		private void getInfo(ValidationInfo info)
		{
			valInfo = info;

			core = CoreFactory.GetCore();

			if (core.IsConnected)
			{
				sc = new SessionController();
				session = createSession(sc);

				try
				{
					sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
					sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
					sc.Execute(session);
				}
				catch (Exception e)
				{
					throw e;
				}
			}
			else
			{
				// Reset the devInfo (set all parameters to null)
				devInfo.ResetFields();

				vr.ResetFields();
				vr.Error = DeviceError.ConnectionFailed;

				// Raise the OnDeviceInformationResult event
				if (OnDeviceInformationResult != null)
				{
					OnDeviceInformationResult(devInfo, vr, "");
				}
			}
		}

		/// <summary>
		/// Create the session used to interact with the device
		/// </summary>
		/// <param name="sc">Comm+ SessionController</param>
		/// <returns>Session</returns>
		[ComVisible(false)]
		private Session createSession(SessionController sc)
		{
			Session session;
			session = sc.CreateSession("DeviceInfo");

			//test the connection with the device
			session.AddCommandFromType("ExecuteTryConnection", SessionItem.DirectionType.outbound, true);

			//request modObj
			session.AddCommandFromType("AskObjectModel", SessionItem.DirectionType.outbound);
			session.AddCommandFromType("ResponseObjectModel", SessionItem.DirectionType.inbound);

			//request fw version
			session.AddCommandFromType("AskFwVersion", SessionItem.DirectionType.outbound);
			session.AddCommandFromType("ResponseFwVersion", SessionItem.DirectionType.inbound);

			//request hw version
			session.AddCommandFromType("AskHwVersion", SessionItem.DirectionType.outbound);
			session.AddCommandFromType("ResponseHwVersion", SessionItem.DirectionType.inbound);

			//request state
			session.AddCommandFromType("AskState", SessionItem.DirectionType.outbound);
			session.AddCommandFromType("ResponseState", SessionItem.DirectionType.inbound);

			//request buffer size
			session.AddCommandFromType("AskBuffer", SessionItem.DirectionType.outbound);
			session.AddCommandFromType("ResponseBuffer", SessionItem.DirectionType.inbound);

			return session;
		}


		#region + EVENTS

		/// <summary>
		/// Listener when comm ends with an error.
		/// Handle the OnDeviceInformationResult event  with the relevant error info.
		/// </summary>
		/// <param name="error">Error code</param>
		[ComVisible(false)]
		private void sc_OnSessionError(Core.Error error)
		{
			Close();

			// Reset the devInfo (set all parameters to null)
			devInfo.ResetFields();
			
			//set the comm error as follows
			vr.ResetFields();
			vr.Error = DeviceError.GenericError;

			// Raise the OnDeviceInformationResult event
			if (OnDeviceInformationResult != null)
			{
				OnDeviceInformationResult(devInfo, vr, error.ToString());
			}
		}

		/// <summary>
		/// Listener when comm ends without an error.
		/// Handle the OnDeviceInformationResult event with the relevant info.
		/// </summary>
		[ComVisible(false)]
		private void sc_OnSessionResult(Session sessionResult)
		{
			Close();
			
			if (sessionResult.CommandsQueue.Count == 1) 
			{
				// if only 1 command was created within the session means that connection with the device failed!
				
				// Reset the devInfo (set all parameters to null)
				devInfo.ResetFields();

				vr.ResetFields();
				vr.Error = DeviceError.ConnectionFailed;

				// Raise the OnDeviceInformationResult event
				if (OnDeviceInformationResult != null)
				{
					OnDeviceInformationResult(devInfo, vr, "");
				}
			}
			else if (sessionResult.CommandsQueue.Count > 1) 
			{
				// Connection with the device succeeded (command list has more than one command)

				//check session completion
				if (sessionResult.ExecuteOk) 
				{
					//get the requested informations
					foreach (SessionItem si in sessionResult.CommandsQueue)
					{
						if (si.Message.ToString().IndexOf("ResponseObjectModel") >= 0)
						{
							ObjectModel obj = (ObjectModel)si.Message;
							devInfo.ModObj = obj.ModObj;
						}
						else if (si.Message.ToString().IndexOf("ResponseFwVersion") >= 0)
						{
							FwVersion obj = (FwVersion)si.Message;
							devInfo.FwVersion = new VVRRBB((byte)obj.Version, (byte)obj.Release, (byte)obj.Build);
						}
						else if (si.Message.ToString().IndexOf("ResponseHwVersion") >= 0)
						{
							HwVersion obj = (HwVersion)si.Message;
							devInfo.HwVersion = new VVRRBB((byte)obj.Version, (byte)obj.Release, (byte)obj.Build);
						}
						else if (si.Message.ToString().IndexOf("ResponseState") >= 0)
						{
							State obj = (State)si.Message;
							devInfo.DeviceState = obj.DeviceState;
						}
						else if (si.Message.ToString().IndexOf("ResponseBuffer") >= 0)
						{
							Nit.Pelsario.Comm.Command.Buffer obj = (Nit.Pelsario.Comm.Command.Buffer)si.Message;
							devInfo.BufferSize = obj.Size;
						}
					}

					vr.ResetFields();

					//determine if a device information verification is requested
					if (valInfo != null) 
					{
						//a check is requested, skip all parameters or not
						switch (valInfo.NoCheck)
						{
							case ValidationInfo.Check.CheckAll:	//check parameters
								if ( devInfo.ModObj==null || !ValidateModObj(devInfo.ModObj, valInfo.ModObj))
								{
									vr.Error = DeviceError.ModObj;
								}
								else if ( devInfo.FwVersion==null || !ValidateVersion(devInfo.FwVersion, valInfo.FwVersion, vr)) 
								{
									vr.Error = DeviceError.Version;
								}
								else if ( devInfo.DeviceState==null || !ValidateState(devInfo.DeviceState, valInfo.DeviceState))
								{
									vr.Error = DeviceError.State;
								}
								break;

							case ValidationInfo.Check.SkipVersion:			//check modObj and state only
								if ( devInfo.ModObj==null || !ValidateModObj(devInfo.ModObj, valInfo.ModObj))
								{
									vr.Error = DeviceError.ModObj;
								}
								else if ( devInfo.DeviceState==null || !ValidateState(devInfo.DeviceState, valInfo.DeviceState))
								{
									vr.Error = DeviceError.State;
								}
								break;

							case ValidationInfo.Check.SkipVersionObjectModel:			//check state only
								if ( devInfo.DeviceState==null || !ValidateState(devInfo.DeviceState, valInfo.DeviceState))
								{
									vr.Error = DeviceError.State;
								}
								break;

							case ValidationInfo.Check.SkipStatus:			//check modObj and fwVersion
								if ( devInfo.ModObj==null || !ValidateModObj(devInfo.ModObj, valInfo.ModObj))
								{
									vr.Error = DeviceError.ModObj;
								}
								else if ( devInfo.FwVersion==null || !ValidateVersion(devInfo.FwVersion, valInfo.FwVersion, vr)) 
								{
									vr.Error = DeviceError.Version;
								}
								break;
							
							case ValidationInfo.Check.SkipAll:			//set all valid
								break;
						}

						//verification terminated
						if (vr.Error == DeviceError.None) 
						{
							vr.IsValid = ValidationResult.Validation.Valid;
						}
						else
						{
							vr.IsValid = ValidationResult.Validation.NotValid;
						}
					}
					else 
					{
						//verification not requested
						vr.IsValid =  ValidationResult.Validation.NotRequested;
					}

					//Raise the OnDeviceInformationResult event
					if (OnDeviceInformationResult != null)
					{
						OnDeviceInformationResult(devInfo, vr, "");
					}

				}
				else
				{
					// Reset the devInfo (set all parameters to null)
					devInfo.ResetFields();

					//device information not retrieved
					vr.ResetFields();
					vr.Error = DeviceError.IncompleteSession;

					//Raise the OnDeviceInformationResult event
					if (OnDeviceInformationResult != null)
					{
						OnDeviceInformationResult(devInfo, vr, "");
					}

				}
			}
		}

		/// <summary>
		/// Validate modObj (wrapper)
		/// </summary>
		/// <returns>true if equal to the specified, false if not</returns>
		[ComVisible(false)]
		private bool ValidateModObj(Nullable<short> dev_modObj, short sp_modObj)
		{
			bool isValid = false;

			if (dev_modObj!=null) 
			{
				if (dev_modObj.Value.CompareTo(sp_modObj)==0)
				{
					//ModObj is valid
					isValid = true;
				}
				else 
				{
					//ModObj isn't valid
					isValid = false;
				}
			}

			return isValid;
		}

		/// <summary>
		/// Validate a version number (wrapper)
		/// </summary>
		/// <returns>true of <= than the specified, false if > than the specified</returns>
		[ComVisible(false)]
		private bool ValidateVersion(VVRRBB dev_version, VVRRBB sp_version, ValidationResult v)
		{
			bool isValid = false;

			if (dev_version.Version > sp_version.Version)
			{
				// version of the device is greater than specified, fw update is not needed
				isValid = false;
			} 
			else 
			{
				// version of the device is equal or less of than the specified, fw update is needed
				isValid = true;

				//determine a fw downgrade
				if (dev_version.Version == sp_version.Version)
				{
					if ( dev_version.Release >  sp_version.Release || 
						 (dev_version.Release == sp_version.Release  &&  dev_version.Build > sp_version.Build ))
					{
						//downgrade
						v.IsDowngrade = true;
					}
					else
					{
						//no downgrade
						v.IsDowngrade = false;
					}
				}
			}

			return isValid;
		}

		/// <summary>
		/// Validate device state (wrapper)
		/// </summary>
		/// <returns>true if equal to the specified, false if not</returns>
		[ComVisible(false)]
		private bool ValidateState(Nullable<byte> dev_state, byte sp_state)
		{
			bool isValid = false;

			if (dev_state!=null) 
			{
				if (dev_state.Value.CompareTo(sp_state)==0)
				{
					//state is valid
					isValid = true;
				}
				else 
				{
					//state isn't valid
					isValid = false;
				}
			}
			
			return isValid;
		}
		#endregion
	}
}
