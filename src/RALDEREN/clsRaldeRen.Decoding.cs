/*
 * Reads captured audio out in pieces, adjusts microphone gain and converts compressed audio to
 * WAV. Captured WAV bytes sit in m_memWavStream and m_memLstnStream. Two cursors, m_intCurPosition
 * and m_intListenPosition, track how far the chunk readers have read, and those readers only move
 * them forward, while the whole-buffer getters ignore them. CheckAGCProcess averages the RMS
 * values gathered in m_lstAGCRMS and moves the input level by 5 points. The file decoders turn Ogg
 * Opus, WebM Opus, Ogg Vorbis and Media Foundation input into a WAV file beside the source. The
 * buffer overload of DecodeOGGBuffer decodes a growing Ogg stream call by call, and
 * DecodeOGGBufferDone resets its state between streams.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using NAudio.CoreAudioApi;
using RALDEREN.Utility;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using System.Text.RegularExpressions;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Opus.WebmFile;
using Concentus.Structs; using Concentus.Enums;
using NAudio.Utils;
using RALDEREN.Vorbis;
using static RALDEREN.Globals;
using RALDEREN.Opus;


namespace RALDEREN
{
	public partial class clsRaldeRen : IDisposable
	{
		#region Public methods

		/// <summary>
		/// Returns the next intChunkSize bytes of m_memWavStream from m_intCurPosition and advances
		/// that cursor, or an empty array when there is not yet enough audio; intChunkSize 0 means
		/// everything from the cursor to the end. While capture runs, a short tail is held back
		/// until a full chunk exists; once DeviceAudioState is Stopped the tail comes back as a
		/// smaller final chunk. Example: a 1046-byte stream and a first call with 320 move the
		/// cursor to 46, return bytes 46 to 365 and leave the cursor at 366.
		/// </summary>
		public Byte[] GetShortcutASRData(int intChunkSize)
		{
			clsMxLogging.UpdateActivityLog((int)MessageCode.AudioFunctionCalled, "Enter - ChunkSize: " + intChunkSize.ToString(), (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
			#region local variables, setup

			bool blnRetrieveAll = false;
			if (intChunkSize == 0)
			{
				blnRetrieveAll = true;
				clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Return All Data", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
			}

			try
			{
				if (m_memWavStream.Length == 0) return new byte[0];
				// Only the case where the unread remainder is no larger than the chunk needs
				// handling here. Example: length 500, cursor 400, chunk 320. When Stopped, the
				// chunk shrinks to 100 and the read ends at 500. While recording, an empty array
				// comes back and the cursor stays at 400, so those bytes are served once more
				// audio arrives. An exact fit falls through unchanged.
				if (m_memWavStream.Length != 0 && (m_memWavStream.Length - m_intCurPosition) <= intChunkSize)
				{
					if (m_intCurPosition > m_memWavStream.Length) return new byte[0];
					if ((m_memWavStream.Length - m_intCurPosition) < intChunkSize && this.DeviceAudioState == AudioState.Stopped)
					{
						//Basically go to end
						intChunkSize = (int)(m_memWavStream.Length - m_intCurPosition);
					}
					else if ((m_memWavStream.Length - m_intCurPosition) < intChunkSize && this.DeviceAudioState != AudioState.Stopped)
					{
						//We havent reached the end 
						return new byte[0];
					}
				}

				// A cursor of 0 marks the first read, so it is moved to 46 to skip the leading
				// header bytes and hand out sample data only. With 44 bytes or fewer nothing
				// beyond the header exists yet, so the cursor jumps to the current end.
				if (m_intCurPosition == 0)
				{
					if (m_memWavStream.Length > 44)
					{
						m_intCurPosition = 46;
						clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Setting position to " + m_intCurPosition + " to skip header", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
					}
					else
					{
						m_intCurPosition = Convert.ToInt32(m_memWavStream.Length);
						clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Setting position to " + m_intCurPosition + " in order to skip header", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
					}
				}
				#endregion

				if (m_intCurPosition < m_memWavStream.Length || blnRetrieveAll)
				{

					// ToArray copies the stream's contents, so the slice is cut from a snapshot.
					// After the copy the cursor sits at the end, so a further call with 0 returns
					// an empty array.
					if (blnRetrieveAll)
					{
						byte[] bArray;
						byte[] data = new byte[m_memWavStream.Length - m_intCurPosition];
						bArray = m_memWavStream.ToArray();
						System.Array.Copy(bArray, m_intCurPosition, data, 0, bArray.Length - m_intCurPosition);
						m_intCurPosition = m_intCurPosition + data.Length;
						clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Returning all available WAV audio " + data.Length + " bytes of " + m_memWavStream.Length, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);


                        return data;
					}
					else
					{
                        // Returning an empty array rather than a partial chunk keeps every
                        // non-final chunk exactly intChunkSize bytes long. The cursor is left
                        // alone so the same request can simply be repeated later.
                        if (intChunkSize > m_memWavStream.Length)
						{
							return new byte[0];
						}
						else if (intChunkSize > (m_memWavStream.Length - m_intCurPosition))
						{
							return new byte[0];
						}
						else
						{
							byte[] bArray;
							byte[] data = new byte[intChunkSize];
							bArray = m_memWavStream.ToArray();
							System.Array.Copy(bArray, m_intCurPosition, data, 0, intChunkSize);
							if (data.Length < intChunkSize)
							{
								m_intCurPosition = m_intCurPosition + data.Length;
							}
							else
							{
								m_intCurPosition = m_intCurPosition + intChunkSize;
							}
							clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Returning WAV audio " + data.Length + " bytes of " + m_memWavStream.Length + " Current count = " + m_intCurPosition, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
							return data;
						}
					}
				}
				else if (m_intCurPosition > m_memWavStream.Length && blnRetrieveAll)
				{
                    return new byte[0];
				}
				else
				{
					
					// Reached when the cursor is at or past the end and all data was not
					// requested; the same size checks apply, so a chunk larger than the unread
					// remainder yields an empty array.
					if (intChunkSize > m_memWavStream.Length)
					{
                        return new byte[0];
					}
					else if (intChunkSize > (m_memWavStream.Length - m_intCurPosition))
					{
						return new byte[0];
					}
					else
					{
						byte[] bArray;
						byte[] data = new byte[intChunkSize];
						bArray = m_memWavStream.ToArray();
						System.Array.Copy(bArray, m_intCurPosition, data, 0, intChunkSize);
						if (data.Length < intChunkSize)
						{
							m_intCurPosition = m_intCurPosition + data.Length;
						}
						else
						{
							m_intCurPosition = m_intCurPosition + intChunkSize;
						}
						clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Returning WAV audio " + data.Length + " bytes of " + m_memWavStream.Length + " Current count = " + m_intCurPosition, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
						return data;
					}
				}
			}
			catch (Exception exc)
			{
				// Show error message
				clsMxLogging.UpdateActivityLog((int)MessageCode.CoreAudioException, "Exception getting buffer data", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				// Notify user
                RaiseErrorCondition(new RaldeRenException("Exception processing data chunk", exc));
				// Errors are logged and reported through RaiseErrorCondition before being
				// rethrown, so callers get both the event and the exception.
				throw;
			}
		}

		/// <summary>
		/// Applies the same chunking rules as GetShortcutASRData, but to m_memLstnStream with its
		/// own cursor m_intListenPosition, so the two readers consume separate buffers
		/// independently. It also tolerates a null stream and treats a failed copy as no data: the
		/// failure is logged and an empty array is returned.
		/// </summary>
		public Byte[] GetListenData(int intChunkSize)
		{
			clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Enter - ChunkSize: " + intChunkSize.ToString(), (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);
			#region local variables, setup

			bool blnRetrieveAll = false;
			if (intChunkSize == 0)
			{
				blnRetrieveAll = true;
				clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Return All Data", (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);
			}

			try
			{
				// A null or empty listen buffer means nothing has been captured for listening yet;
				// both cases return an empty array without touching the cursor.
				if (m_memLstnStream == null) return new byte[0]; if (m_memLstnStream.Length == 0) return new byte[0];
				if (m_memLstnStream.Length != 0 && (m_memLstnStream.Length - m_intListenPosition) <= intChunkSize)
				{
					if (m_intListenPosition > m_memLstnStream.Length) return new byte[0];
					if ((m_memLstnStream.Length - m_intListenPosition) < intChunkSize && this.DeviceAudioState == AudioState.Stopped)
					{
						//Basically go to end
						intChunkSize = (int)(m_memLstnStream.Length - m_intListenPosition);
					}
					else if ((m_memLstnStream.Length - m_intListenPosition) < intChunkSize && this.DeviceAudioState != AudioState.Stopped)
					{
						//We havent reached the end 
						return new byte[0];
					}
				}

				if (m_intListenPosition == 0)
				{
					if (m_memLstnStream.Length > 44)
					{
						m_intListenPosition = 46;
						clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Setting position to " + m_intListenPosition + " to skip header", (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);
					}
					else
					{
						m_intListenPosition = Convert.ToInt32(m_memLstnStream.Length);
						clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Setting position to " + m_intListenPosition + " in order to skip header", (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);
					}
				}
				#endregion

				if (m_intListenPosition < m_memLstnStream.Length || blnRetrieveAll)
				{

					if (blnRetrieveAll)
					{
						byte[] bArray;
						byte[] data = new byte[m_memLstnStream.Length - m_intListenPosition];
						bArray = m_memLstnStream.ToArray();
						// A copy failure returns before the cursor is updated, so the position
						// still points at the bytes that could not be copied.
						try
						{
							System.Array.Copy(bArray, m_intListenPosition, data, 0, bArray.Length - m_intListenPosition);
						}
						catch (Exception exc1)
						{
							clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Buffer copy issue " + bArray.Length + " bytes of " + m_memLstnStream.Length + " Msg:" +  exc1.Message, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
							return new byte[0];
						}
						m_intListenPosition = m_intListenPosition + data.Length;
						clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Returning all available WAV audio " + data.Length + " bytes of " + m_memLstnStream.Length, (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);


						return data;
					}
					else
					{
						if (intChunkSize > m_memLstnStream.Length)
						{
							return new byte[0];
						}
						else if (intChunkSize > (m_memLstnStream.Length - m_intListenPosition))
						{
							return new byte[0];
						}
						else
						{
							byte[] bArray;
							byte[] data = new byte[intChunkSize];
							bArray = m_memLstnStream.ToArray();
							try
							{
								System.Array.Copy(bArray, m_intListenPosition, data, 0, intChunkSize);
							}
							catch (Exception exc1)
							{
								clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Buffer copy issue " + bArray.Length + " bytes of " + m_memLstnStream.Length + " Msg:" + exc1.Message, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
								return new byte[0];
							}
							if (data.Length < intChunkSize)
							{
								m_intListenPosition = m_intListenPosition + data.Length;
							}
							else
							{
								m_intListenPosition = m_intListenPosition + intChunkSize;
							}
							clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Returning WAV audio " + data.Length + " bytes of " + m_memLstnStream.Length + " Current count = " + m_intListenPosition, (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);
							return data;
						}
					}
				}
				else if (m_intListenPosition > m_memLstnStream.Length && blnRetrieveAll)
				{
					return new byte[0];
				}
				else
				{
					if (intChunkSize > m_memLstnStream.Length)
					{
						return new byte[0];
					}
					else if (intChunkSize > (m_memLstnStream.Length - m_intListenPosition))
					{
						return new byte[0];
					}
					else
					{
						byte[] bArray;
						byte[] data = new byte[intChunkSize];
						bArray = m_memLstnStream.ToArray();
						try
						{
							System.Array.Copy(bArray, m_intListenPosition, data, 0, intChunkSize);
						}
						catch (Exception exc1)
						{
							clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Buffer copy issue " + bArray.Length + " bytes of " + m_memLstnStream.Length + " Msg:" + exc1.Message, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
							return new byte[0];
						}
						if (data.Length < intChunkSize)
						{
							m_intListenPosition = m_intListenPosition + data.Length;
						}
						else
						{
							m_intListenPosition = m_intListenPosition + intChunkSize;
						}
						clsMxLogging.UpdateActivityLog((int)MessageCode.ASREngineListenModeAudioRead, "Returning WAV audio " + data.Length + " bytes of " + m_memLstnStream.Length + " Current count = " + m_intListenPosition, (short)MessageLevel.Trace_Low3, (int)DetailLevel.AudioInfo);
						return data;
					}
				}
			}
			catch (Exception exc)
			{
				// Show error message
				clsMxLogging.UpdateActivityLog((int)MessageCode.ErrorGettingListenModeBuffer, "Exception getting buffer data", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				// Notify user
				this.RaiseErrorCondition(new RaldeRenException("Exception processing data chunk", exc));
				throw;
			}
		}


		/// <summary>
		/// Returns a copy of all of m_memWavStream from byte 0, header included, without reading or
		/// moving m_intCurPosition. A null or empty stream gives an empty array; other failures are
		/// logged, reported through RaiseErrorCondition and rethrown.
		/// </summary>
		public Byte[] GetASRAudioData(bool blnUlaw = false)
		{
			clsMxLogging.UpdateActivityLog((int)MessageCode.AudioFunctionCalled, "Enter - uLaw : " + blnUlaw.ToString(), (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
			try
			{
				if (m_memWavStream == null) return new byte[0]; if (m_memWavStream.Length == 0) return new byte[0];
				Byte[] bArray;
				if (blnUlaw == false)
				{
					byte[] data = new byte[m_memWavStream.Length];
					bArray = m_memWavStream.ToArray();
					System.Array.Copy(bArray, 0, data, 0, bArray.Length);
					clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Returning all available WAV audio " + data.Length + " bytes of " + m_memWavStream.Length, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
					return data;
				}
				else
				{
					byte[] data = new byte[m_memWavStream.Length];
					bArray = m_memWavStream.ToArray();
					System.Array.Copy(bArray, 0, data, 0, bArray.Length);





					clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Returning all available WAV audio " + data.Length + " bytes of " + m_memWavStream.Length, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
					return data;
				}
			}
			catch (Exception exc)
			{
				// Show error message
				clsMxLogging.UpdateActivityLog((int)MessageCode.CoreAudioException, "Exception getting buffer data", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				// Notify user
				this.RaiseErrorCondition(new RaldeRenException("Exception processing data chunk", exc));
				throw;
			}
		}

		/// <summary>
		/// Returns a copy of everything in m_memOGGStream, with the same empty-array and error
		/// handling as GetASRAudioData.
		/// </summary>
		public Byte[] GetOPUSAudioData()
		{
			clsMxLogging.UpdateActivityLog((int)MessageCode.OPUSFunctionCalled, "Enter: ", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
			try
			{
				if (m_memOGGStream == null) return new byte[0]; if (m_memOGGStream.Length == 0) return new byte[0];
				Byte[] bArray;
				byte[] data = new byte[m_memOGGStream.Length];
				bArray = m_memOGGStream.ToArray();
				System.Array.Copy(bArray, 0, data, 0, bArray.Length);
				clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Returning all available OPUS audio " + data.Length + " bytes of " + m_memOGGStream.Length, (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
				return data;
			}
			catch (Exception exc)
			{
				// Show error message
				clsMxLogging.UpdateActivityLog((int)MessageCode.CoreAudioException, "Exception getting buffer data", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				// Notify user
				this.RaiseErrorCondition(new RaldeRenException("Exception processing data chunk", exc));
				throw;
			}
		}


		/// <summary>
		/// Runs one automatic gain control step once m_dblAGCcounter has reached AGCBASECHECK: it
		/// averages the RMS values in m_lstAGCRMS and moves the input level 5 points against the
		/// deviation. An average above 2700 lowers the level, one below 600 raises it, and anything
		/// between is left alone. Returns the average when a step ran, and 0 when the counter is
		/// too low, no RMS values exist or an exception occurs.
		/// </summary>
		private double CheckAGCProcess()
		{
			float volume = 0;
			double dblReturn = 0.0;
			try
			{
				clsMxLogging.UpdateActivityLog((int)MessageCode.AGCProcessCheck, "Enter", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);


				if (m_dblAGCcounter >= AGCBASECHECK)
				{
					clsMxLogging.UpdateActivityLog((int)MessageCode.AGCProcessCheck, "AGC check processing...", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
					double dblAverage = -1;
					//Get the average
					if (m_lstAGCRMS != null && m_lstAGCRMS.Count > 0)
					{
						dblAverage = m_lstAGCRMS.Average();
					}              

                    // With no RMS values, the counter and the list are left as they are, so the
                    // check is attempted again on the next call.
                    if (dblAverage == -1) return dblReturn;

					if (dblAverage > 2700)
					{
                        // Outside the accepted range the threshold drops to 10, so m_dblAGCcounter
                        // needs to reach only 10 before the next adjustment; inside the range it
                        // is set to 20 further down.
                        AGCBASECHECK = 10;
                        if (IsCitrixAudio == false)
						{
							MMDevice device = null;
							try
							{
								// The level comes from the selected recording device or, when none
								// is set, from the default capture device. MasterVolumeLevelScalar
								// runs from 0.0 to 1.0, so multiplying by 100 gives a 0 to 100
								// level. Any failure falls back to the stored m_intInputLevel.
								if (m_RecordDevice != null)
								{
									device = m_RecordDevice.Device;
								}
								else
								{
									device = WasapiCapture.GetDefaultCaptureDevice();
								}
								volume = device.AudioEndpointVolume.MasterVolumeLevelScalar*100;
							}
							catch
							{
								volume = m_intInputLevel;
							}
						}
						else
						{
							// Under Citrix the audio endpoint is not queried: the level comes from
							// CitrixInputVol, and the new value is raised as an event instead of
							// being set directly.
							volume = CitrixInputVol;
						}
						// The new level must land strictly between 0 and 100, otherwise nothing
						// changes. Example: a level of 47.8 gives 42.8, passed on as 42 by the int
						// cast; a level of 4 gives -1 and is skipped.
						if ((volume - 5) > 0 && (volume - 5) < 100)
						{
							clsMxLogging.UpdateActivityLog((int)MessageCode.AGCProcessCheck, "Decrease microphone gain, Automatic Gain Control RMS: " + dblAverage.ToString(), (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
							if (IsCitrixAudio)
							{
								this.RaiseInputLevel((int)(volume - 5));
							}
							else
							{
								SetInputLevel((int)(volume - 5));
							}
						}
					}
					else if (dblAverage < 600)
					{
                        AGCBASECHECK = 10;
                        if (IsCitrixAudio == false)
						{
							MMDevice device = null;
							try
							{
								if (m_RecordDevice != null)
								{
									device = m_RecordDevice.Device;
								}
								else
								{
									device = WasapiCapture.GetDefaultCaptureDevice();
								}
								volume = device.AudioEndpointVolume.MasterVolumeLevelScalar * 100;
							}
							catch
							{
								volume = m_intInputLevel;
							}

						}
						else
						{
							volume = CitrixInputVol;
						}
						// The same bounds apply when raising: 60 becomes 65 and is applied, while
						// 95 becomes 100 and is skipped.
						if ((volume + 5) > 0 && (volume + 5) < 100)
						{
							clsMxLogging.UpdateActivityLog((int)MessageCode.AGCProcessCheck, "Increase microphone gain, Automatic Gain Control RMS: " + dblAverage.ToString(), (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
							if (IsCitrixAudio)
							{
								this.RaiseInputLevel((int)(volume + 5));
							}
							else
							{
								SetInputLevel((int)(volume + 5));
							}
						}
					}
					else
					{
						//Dont do anything, we are in the sweet spot
						AGCBASECHECK = 20;
                    }

                    // Clearing the list and resetting the counter starts a fresh averaging window
                    // for the next step.
                    if (dblAverage != -1)
                    {
                        //Clear the counter 
                        m_lstAGCRMS.Clear();
                        m_dblAGCcounter = 0;
                        return dblAverage;
                    }
                    

				}
				else
				{
					clsMxLogging.UpdateActivityLog((int)MessageCode.AGCProcessCheck, "Criteria for AGC check not satisfied", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
				}

				return dblReturn;
			
			}
			catch (Exception exc)
			{
				clsMxLogging.UpdateActivityLog((int)MessageCode.AGCProcessCheckException, "Exception during AGC check", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				return dblReturn;
			}
		}


		/// <summary>
		/// Cuts a section out of m_memWavStream. intAudioPosition and intAudioLength are in
		/// milliseconds and map to bytes at 16 kHz, 16-bit mono, which is 32000 bytes per second or
		/// 32 per ms. Example: position 1500 and length 500 keep bytes 0 to 47999 and everything
		/// from 64000 on, dropping 16000 bytes. Both offsets count from byte 0 and are capped at
		/// the stream length. Returns false after logging if any step fails.
		/// </summary>
		public bool DeleteFromTo(int intAudioPosition,int intAudioLength)
		{
			bool blnSuccess = true;

			try
			{
				clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Enter", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);

				//Get the array out
				byte[] bFullList = m_memWavStream.ToArray();
				WaveFormat myformat = new WaveFormat(16000, 16, 1);
				//We want to return from start to the position, header included
				int numbytes = (int)Math.Min(bFullList.Length, (intAudioPosition / 1000.0) * myformat.AverageBytesPerSecond);

				//Preserve what follows the section
				int intSectionEnd = (int)Math.Min(bFullList.Length, numbytes + (intAudioLength / 1000.0) * myformat.AverageBytesPerSecond);


				// bFullList was copied out above, so the stream's own backing array can be zeroed
				// and the stream truncated without losing the audio being kept; GetBuffer exposes
				// the whole array, including capacity past the old length.
				byte[] buff = m_memWavStream.GetBuffer();
				Array.Clear(buff, 0, buff.Length);
				m_memWavStream.Position = 0;
				m_memWavStream.SetLength(0);


				// The head up to numbytes and the tail from intSectionEnd are written back to
				// back, and SetLength trims the stream to exactly what was written.
				m_memWavStream.Write(bFullList, 0, numbytes);
				m_memWavStream.Write(bFullList, intSectionEnd, bFullList.Length - intSectionEnd);
				m_memWavStream.SetLength(m_memWavStream.Position);
				// After the rewrite, m_rawSource is moved to the new end and the full rewritten
				// stream is written to m_waveWriter and flushed. ProcessPositionInformation(false)
				// then runs once the raw source sits at its end.
				m_rawSource.SetPosition(m_memWavStream.Length);

				m_waveWriter.Write(m_memWavStream.ToArray(), 0, (int)m_memWavStream.Length);
				m_waveWriter.Flush();

				m_rawSource.SetPosition(m_rawSource.Length); //This will force a run and we'll see the end

				this.ProcessPositionInformation(false);

				clsMxLogging.UpdateActivityLog((int)MessageCode.AudioInfoMessage, "Exit", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
			}
			catch (Exception exc)
			{
				//Error
				clsMxLogging.UpdateActivityLog((int)MessageCode.CoreAudioException, "Exception deleting audio section ", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				blnSuccess = false;
			}
			return blnSuccess;
		}


		/// <summary>
		/// Decodes the OPUS file into a waveform
		/// </summary>
		public bool DecodeOPUSFile(string strFileName)
		{
			string strtemppath;
			MemoryStream rawMemWav;

			// Decodes an Ogg Opus file at 16 kHz mono into a WAV file with the same name and a
			// .wav extension, returning false after logging on any failure. Decoded packets are
			// first gathered as 16-bit samples in rawMemWav through ww. They are then read back
			// and passed through the NAudio conversion chain to produce the file.
			try
			{
				strtemppath = Path.ChangeExtension(strFileName, ".wav");
				rawMemWav = new MemoryStream();
				// IgnoreDisposeStream keeps rawMemWav open when ww is closed or disposed, so the
				// memory stream stays usable afterwards.
				var ww = new WaveFileWriter(new IgnoreDisposeStream(rawMemWav), new WaveFormat(16000, 16, 1));


                using (var fileStream = new FileStream(strFileName, FileMode.Open))
				{
					var stream = new OpusOggReadStream(new OpusDecoder(16000, 1), fileStream);
					while (stream.HasNextPacket)
					{
						// Each decoded packet is a byte array of 16-bit samples. WaveBuffer views
						// the same bytes as shorts, so n = Length / 2 samples are copied and an
						// odd trailing byte would be dropped. Example: 640 bytes give 320 samples,
						// which is 20 ms at 16 kHz.
						byte[] packet = stream.DecodeNextPacket();

						var n = packet.Length / 2;
						var wb = new WaveBuffer(packet);
						var bBuffer = new short[n];
						for (var i = 0; i < n; i++) bBuffer[i] = wb.ShortBuffer[i];

						if (bBuffer != null)
						{
							ww.WriteSamples(bBuffer, 0, bBuffer.Length);
						}
					}                   
                }

                // Rewinding lets the raw reader start at the first byte that ww wrote.
                rawMemWav.Position = 0;
			


				using (var reader = new RawSourceWaveStream(rawMemWav, ww.WaveFormat))
				{
					// Pcm16BitToSampleProvider turns 16-bit PCM into floats,
					// WdlResamplingSampleProvider resamples to 16000 Hz, and
					// SampleToWaveProvider16 turns the result back into 16-bit PCM for the file.
					var convertedReader = new SampleToWaveProvider16(
						new WdlResamplingSampleProvider(
							new Pcm16BitToSampleProvider(reader),
							16000
						));


					using (var resampledWriter = new WaveFileWriter(strtemppath, convertedReader.WaveFormat))
					{
						// The buffer holds one second of output, 32000 bytes at 16 kHz 16-bit
						// mono, and the loop ends when Read returns 0.
						var buffer = new byte[convertedReader.WaveFormat.AverageBytesPerSecond];
						while (true)
						{
							var read = convertedReader.Read(buffer, 0, buffer.Length);
							if (read > 0)
							{
								resampledWriter.Write(buffer, 0, read);
							}
							else
							{
								break;
							}
						}
					}
				}




                // ww is flushed and closed only after the output file is complete; rawMemWav
                // survives this because of the IgnoreDisposeStream wrapper.
                ww.Flush();
                ww.Close();

                
                return true;
				
			}
			catch (Exception exc)
			{
				//Error
                clsMxLogging.UpdateActivityLog((int)MessageCode.ExceptionDuringOPUSDecode, "Exception decoding OPUS file", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				return false;
			}
		}

        /// <summary>
		/// Decodes the Webm file into a waveform
		/// </summary>
		public bool DecodeWebmFile(string strFileName)
        {
            string strtemppath;
            MemoryStream rawMemWav;

            // Uses the same pipeline as DecodeOPUSFile, except that the whole WebM file is read
            // into memory first and OpusWebmReadStream pulls the Opus packets out of it.
            try
            {
                strtemppath = Path.ChangeExtension(strFileName, ".wav");
                rawMemWav = new MemoryStream();
                var ww = new WaveFileWriter(new IgnoreDisposeStream(rawMemWav), new WaveFormat(16000, 16, 1));



                using (var fileStream = new MemoryStream(File.ReadAllBytes(strFileName)))
                {
                    var stream = new OpusWebmReadStream(new OpusDecoder(16000, 1), fileStream);
                    while (stream.HasNextPacket)
                    {
                        byte[] packet = stream.DecodeNextPacket();

                        var n = packet.Length / 2;
                        var wb = new WaveBuffer(packet);
                        var bBuffer = new short[n];
                        for (var i = 0; i < n; i++) bBuffer[i] = wb.ShortBuffer[i];

                        if (bBuffer != null)
                        {
                            ww.WriteSamples(bBuffer, 0, bBuffer.Length);
                        }
                    }
                }

                rawMemWav.Position = 0;



                using (var reader = new RawSourceWaveStream(rawMemWav, ww.WaveFormat))
                {
                    var convertedReader = new SampleToWaveProvider16(
                        new WdlResamplingSampleProvider(
                            new Pcm16BitToSampleProvider(reader),
                            16000
                        ));


                    using (var resampledWriter = new WaveFileWriter(strtemppath, convertedReader.WaveFormat))
                    {
                        var buffer = new byte[convertedReader.WaveFormat.AverageBytesPerSecond];
                        while (true)
                        {
                            var read = convertedReader.Read(buffer, 0, buffer.Length);
                            if (read > 0)
                            {
                                resampledWriter.Write(buffer, 0, read);
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                }




                ww.Flush();
                ww.Close();


                return true;

            }
            catch (Exception exc)
            {
                //Error
                clsMxLogging.UpdateActivityLog((int)MessageCode.ExceptionDuringWebmDecode, "Exception decoding Webm file", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
                return false;
            }
        }


        /// <summary>
        /// Decode the OGG file into a WAV file
        /// </summary>
        public bool DecodeOGGFile(string strFileName)
		{
			string strtemppath;
			// Decodes an Ogg Vorbis file into a WAV file beside it with a .wav extension.
			// Wave32To16Stream converts 32-bit float samples to 16-bit PCM, and CreateWaveFile
			// reads the stream to its end. Returns false after logging on failure.
			try
			{
				strtemppath = Path.ChangeExtension(strFileName, ".wav");

				using (VorbisWaveReader pcm = new VorbisWaveReader(strFileName))
				{
					using (WaveStream stream = new Wave32To16Stream(pcm))
					{
						WaveFileWriter.CreateWaveFile(strtemppath, stream);
					}
				}
			}
			catch (Exception exc)
			{
				//Error
				clsMxLogging.UpdateActivityLog((int)MessageCode.ExceptionDuringOGGDecode, "Exception decoding OGG file", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				return false;
			}
			return true;
		}

		public bool DecodeMP3File(string strFileName)
		{
			string strtemppath;
			// Decodes a file through Media Foundation into a WAV file in the reader's own output
			// format, with no rate or sample-width conversion. The output name replaces ".wav"
			// case-insensitively with "_copy.wav", so "Take1.WAV" becomes "Take1_copy.wav". The
			// input is loaded fully into memory so the reader works from a MemoryStream. Returns
			// false after logging on failure.
			try
			{
				strtemppath = Regex.Replace(strFileName, @"\.wav", "_copy.wav", RegexOptions.IgnoreCase);

				using (MemoryStream mstr = new MemoryStream(File.ReadAllBytes(strFileName)))
				{
					using (StreamMediaFoundationReader pcm = new StreamMediaFoundationReader(mstr, null))
					{
						WaveFileWriter.CreateWaveFile(strtemppath, pcm);
					}
				}
			}
			catch (Exception exc)
			{
				//Error
				clsMxLogging.UpdateActivityLog((int)MessageCode.ExceptionDuringOGGDecode, "Exception decoding MP3 file", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Decode the OGG file into a WAV buffer
		/// </summary>
		public byte[] DecodeOGGBuffer(string strFileName)
		{
			// Decodes a whole Ogg Vorbis file into an in-memory WAV, header included, and returns
			// its bytes, or null after logging on failure. Disposing the writer closes
			// audio_Stream, but MemoryStream.ToArray still works on a closed stream, so the bytes
			// are taken afterwards.
			MemoryStream audio_Stream = new MemoryStream();
			try
			{
				string strtemppath= Path.ChangeExtension(strFileName, ".wav");

				using (VorbisWaveReader pcm = new VorbisWaveReader(strFileName))
				{
					using (WaveStream stream = new Wave32To16Stream(pcm))
					{
						using (WaveFileWriter writer = new WaveFileWriter(audio_Stream, stream.WaveFormat))
						{
							// The whole converted stream is read with a single Read call into a
							// buffer of stream.Length bytes.
							byte[] bBuffer = new byte[stream.Length];
							stream.Position = 0;
							stream.Read(bBuffer, 0, bBuffer.Length);
							writer.Write(bBuffer, 0, bBuffer.Length);
							writer.Flush();
						}

						return audio_Stream.ToArray();
					}
				}
			}
			catch (Exception exc)
			{
				//Error
				clsMxLogging.UpdateActivityLog((int)MessageCode.ExceptionDuringOGGBufferDecode, "Exception decoding OGG buffer", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				return null;
			}
		}


		/// <summary>
		/// Decode the OGG buffer into a WAV buffer
		/// </summary>
		public byte[] DecodeOGGBuffer(byte[] byData, int intChunkSize)
		{
			// Decodes a growing Ogg Vorbis stream one call at a time. Each call appends
			// intChunkSize bytes from byData to m_memTmpOGGStream. Once at least 4020 bytes have
			// built up in total, it returns headerless 16-bit PCM for what m_vorbis reads, or null
			// when nothing new is available or on error. The first decode creates m_vorbis over
			// the shared temp stream; later calls ask it for another page, and DecodeOGGBufferDone
			// resets all of this between streams.
			clsMxLogging.UpdateActivityLog((int)MessageCode.DecodeOggAudioBuffer, "Enter", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);

			// New method to receive the buffer
			byte[] byTmp = new byte[intChunkSize];
			// Only the first intChunkSize bytes of byData are used, and they are always written at
			// the end of the temp stream, whatever its current position.
			Array.Copy(byData, byTmp, intChunkSize);
			// Append raw OGG audio stream
			this.m_memTmpOGGStream.Position = this.m_memTmpOGGStream.Length;
			this.m_memTmpOGGStream.Write(byTmp, 0, byTmp.Length);
            this.m_intTmpOggbytes += intChunkSize;

            if (this.DeviceAudioState == AudioState.Stopped 
				&& this.DeviceAudioState == AudioState.RequestedStop 
				&& this.DeviceAudioState == AudioState.Paused)
			{
				clsMxLogging.UpdateActivityLog((int)MessageCode.ContinuousDecodeLoop, "Decode called in non-active state", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
				return null;
			}

			// Below 4020 accumulated bytes nothing is decoded; the data stays in the temp stream
			// and counts toward the next call.
			if (this.m_intTmpOggbytes < 4020)
			{
				return null;
			}
			

			#region TrueDecode
			try
			{
				if (m_vorbis != null)
				{
					// On later calls the offset of the next page is recorded and AddSamples tries
					// to take in another page. On success the reader is set back to the decode
					// position saved on the previous pass, so reading continues from there. If no
					// full page is available yet, null is returned and the buffered bytes wait for
					// the next chunk.
					this.m_lngLastPagePosition = this.m_vorbis.NextPageOffset;
					//Need another page
					if (this.m_vorbis.AddSamples() == true)
					{
						try
						{
							this.m_vorbis.m_clsOGGReader.DecodedPosition= this.m_lngLastDecodePosition;
						}
						catch
						{
							clsMxLogging.UpdateActivityLog((int)MessageCode.InitVorbisDecodeUnableToSet, "Unable to set the last decode position", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
						}
					}
					else
					{
						clsMxLogging.UpdateActivityLog((int)MessageCode.InitVorbisDecodePartial, "Not enough data for another page", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
                        return null;
                    }
				}
				else
				{
					this.m_vorbis = new VorbisStreamReader(m_memTmpOGGStream);
                }
				// A zero or unchanged reader length means nothing new has been decoded since the
				// last call, so null is returned without reading. Otherwise the new length is
				// stored for the next comparison.
				if (this.m_vorbis.Length == 0 || this.m_vorbis.Length == m_intOggBufferLen)
				{
					if (m_vorbis != null) return null; 
				}

				if (m_vorbis != null)
				{
					m_intOggBufferLen = (int)m_vorbis.Length;
					try
					{
						// The decoded position is saved before and after the read; the value saved
						// after a successful read is the one the next AddSamples pass restores.
						this.m_lngLastDecodePosition = this.m_vorbis.m_clsOGGReader.DecodedPosition;
					}
					catch
					{
						clsMxLogging.UpdateActivityLog((int)MessageCode.ContinuousDecodeLoopUnableToGetPos, "There was a problem getting the decoded position", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
					}
					long lngNext = m_vorbis.NextPageOffset;

					// The buffer is sized to the reader's full length, and intBytesRead is how much was
					// actually read.
					byte[] bBuffer = new byte[this.m_intOggBufferLen];
					int intBytesRead = this.m_vorbis.Read(bBuffer, 0, bBuffer.Length);

					if (intBytesRead > 0)
					{
						try
						{
							this.m_lngLastDecodePosition = this.m_vorbis.m_clsOGGReader.DecodedPosition;
						}
						catch
						{
							clsMxLogging.UpdateActivityLog((int)MessageCode.ContinuousDecodeLoopUnableToGetPos, "Unable to get the updated Last decode position", (short)MessageLevel.Trace_Low, (int)DetailLevel.AudioInfo);
						}

						// Only the intBytesRead bytes read are converted from 32-bit to 16-bit samples,
						// halving the size: 8000 bytes in gives 4000 bytes out. The bytes come
						// from the converting stream, not from msTmp, so the result carries no WAV
						// header.
						byte[] outarr = new byte[intBytesRead];
						Array.Copy(bBuffer, outarr, intBytesRead);
						MemoryStream mstr = new MemoryStream(outarr);
						// The raw float bytes are wrapped in m_simplerawstream with the reader's
						// WaveFormat so that Wave32To16Stream can convert them.
						this.m_simplerawstream = new RawSourceWaveStream(mstr, this.m_vorbis.WaveFormat);
						MemoryStream msTmp = new MemoryStream();
						using (WaveStream stream = new Wave32To16Stream(this.m_simplerawstream))
						{
							using (WaveFileWriter writer = new WaveFileWriter(msTmp, stream.WaveFormat))
							{
								byte[] bByt = new byte[stream.Length];
								stream.Position = 0;
								stream.Read(bByt, 0, bByt.Length);
								return bByt;
							}
						}
					}
					else
					{
						return null;
					}
				}
				else
				{
					return null;
				}
			}
			catch (Exception exc)
			{
                // A failure is logged under a different code and message depending on whether
                // capture is still active, and null is returned in both cases.
                if (this.DeviceAudioState != AudioState.Stopped && this.DeviceAudioState != AudioState.RequestedStop && this.DeviceAudioState != AudioState.Paused)
                {
                    //Error
                    clsMxLogging.UpdateActivityLog((int)MessageCode.ExceptionDuringOGGBufferDecode, "Exception decoding OGG buffer", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				}
				else
				{
					clsMxLogging.UpdateActivityLog((int)MessageCode.DecodeOggAudioBuffer, "There was an issue attempting to decode the OGG buffer while in a non active state", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
				}
				return null;
			}
			#endregion
		}


		/// <summary>
		/// Resets incremental Ogg decoding by zeroing the byte count, the cached length and the
		/// saved decode position and disposing m_vorbis. It leaves m_memTmpOGGStream as a new empty
		/// MemoryStream, so the next DecodeOGGBuffer call starts a fresh stream and creates a new
		/// reader. Exceptions are logged and not rethrown.
		/// </summary>
		public void DecodeOGGBufferDone()
		{
			try
			{
				clsMxLogging.UpdateActivityLog((int)MessageCode.DecodeOGGBufferDone, "Enter", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);

                m_intTmpOggbytes = 0;
                m_intOggBufferLen = 0;
                m_lngLastDecodePosition = 0;
                
                // The reader is disposed before the temp stream it reads from is cleared and
                // replaced.
                if (this.m_vorbis != null)
				{
					this.m_vorbis.Dispose();
					this.m_vorbis = null;
                }


                try
                {
                    if (this.m_memTmpOGGStream != null)
                    {
                        // A readable stream has its backing array zeroed and its length set to 0
                        // before the reference is dropped; a closed stream that raises
                        // ObjectDisposedException is simply replaced.
                        if (this.m_memTmpOGGStream.CanRead)
                        {
                            if (this.m_memTmpOGGStream.Length> 0)
                            {
                                byte[] buff = m_memTmpOGGStream.GetBuffer();
                                Array.Clear(buff, 0, buff.Length);
                            }
                            this.m_memTmpOGGStream.SetLength(0);
                        }
                        this.m_memTmpOGGStream = null;
                    }
                    if (this.m_memTmpOGGStream == null)
                    {
                        this.m_memTmpOGGStream = new MemoryStream();
                    }

                }
                catch (ObjectDisposedException)
                {
                    this.m_memTmpOGGStream = null;
                }

                // Whichever path ran above, the field holds a usable stream before the method
                // exits.
                if (this.m_memTmpOGGStream == null)
                {
                    this.m_memTmpOGGStream = new MemoryStream();
                }
                clsMxLogging.UpdateActivityLog((int)MessageCode.DecodeOGGBufferDone, "Exit", (short)MessageLevel.Trace_Lowest, (int)DetailLevel.AudioInfo);
				
			}
			catch (Exception exc)
			{
				clsMxLogging.UpdateActivityLog((int)MessageCode.VorbisExceptionDecodeCompletion, "Exception clearing the OGG buffer", (short)MessageLevel.Trace_Highest, exc, (int)DetailLevel.AudioInfo);
            }
		}
        #endregion

    }

}
