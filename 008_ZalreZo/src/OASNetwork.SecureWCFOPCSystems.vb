' Takes an incoming service request as bytes, in either protobuf or legacy object-array form, and
' either relays it to another node or handles it locally. For requests of version 2 or later with
' hosting mode 1, a node name containing "SUBNODE_" leads to a direct forward to the next node's
' service. Any other mode 1 request is put on OASLDC.RemoteSCADAHostingSendQueue, and the caller
' blocks on a ManualResetEventSlim keyed by a new GUID in m_RemoteSCADAMREs until a reply appears
' in OASLDC.RemoteSCADAHostingResponseHashtable or the wait times out. Requests that are not
' relayed go through localSecureWCFOPCSystemsAsBytes to localSecureWCFOPCSystems. Exceptions are
' caught, logged when m_LogErrors is set, and turned into Nothing.
Option Explicit On
Option Infer Off
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

Partial Class OASNetwork


	''' <summary>
	''' This is the WCF service routine (aka the main routine).  
	''' 
	''' NOTE: Calling SecureWCFOPCSystemsGetVersion() should be used to prevent leaking ASI layer versions to non-admin users.  The reason is malicious
	''' users can then potential take advantage of known vulerabilities in old versions of the ASI software.
	''' </summary>
	''' <param name="byteArray"></param>
	''' <param name="UseProtobuf"></param>
	''' <returns></returns>
	Friend Shared Function SecureWCFOPCSystems(byteArray() As Byte, UseProtobuf As Boolean, OnlyAllowGetVersion As Boolean, UseAB As Boolean, A As String, B As String, InstanceID As String) As Byte()

		' We do have a null passed in (when there is no data to return for example)
		If byteArray Is Nothing Then Return Nothing

		' The outer Try turns any exception, such as a packet that fails to deserialize or a bad
		' cast on a legacy array element, into a logged error and a Nothing return.
		Try

			Dim CommandStr As String
			' These stay at 0 and an empty string for version 1 requests, and are still passed to
			' the local handler.
			Dim RemoteSCADAHosting As Integer = 0
			Dim RemoteSCADAHostingNodeName As String = ""

			Dim OPCItem As BrilaRel.OASPacket
			Dim FunctionName As String
			If UseProtobuf Then

				OPCItem = ProtoBuf.Serializer.Deserialize(Of BrilaRel.OASPacket)(New IO.MemoryStream(byteArray))

				' Only version 2 or later carries the hosting fields; version 1 packets skip
				' straight to local dispatch.
				If OPCItem.Version >= 2 Then


					' The GUID is the correlation key for this call: it keys the wait event and
					' the response entry, and is written into SendingGUID on the queued path.
					Dim myGuid As Guid = Guid.NewGuid()
					FunctionName = myGuid.ToString()


					' The incoming LDCMode is copied into an Integer before the packet field is
					' rewritten below, so the test against 1 uses the value the sender set.
					RemoteSCADAHosting = OPCItem.LDCMode
					RemoteSCADAHostingNodeName = OPCItem.LDCHost
					Try

						If RemoteSCADAHosting = 1 Then
							Dim IsSubNode As Boolean = False
							' Any name containing "SUBNODE_" picks the chained forwarding path;
							' every other name goes through the send queue.
							If RemoteSCADAHostingNodeName.ToUpper().Contains("SUBNODE_") Then
								IsSubNode = True
							End If

							If IsSubNode Then
								' The forwarded packet's mode is rewritten so the receiving side
								' sees either SubNode or ReturnPath, with the GUID attached for
								' ReturnPath.
								OPCItem.LDCMode = BrilaRel.OASPacket._LDCMode.SubNode
							Else
								OPCItem.LDCMode = BrilaRel.OASPacket._LDCMode.ReturnPath
								OPCItem.SendingGUID = FunctionName
							End If

							Dim WatchDogTime As DateTime = DateTime.UtcNow
							If IsSubNode Then
								' Each branch in the loop body returns, so only the first hop is
								' peeled here. For "hostA<dot>local_SUBNODE_hostB", NodeIndex is
								' 15, the target becomes "hostA.local", and removing 15 + 9
								' characters (the length of "_SUBNODE_") leaves "hostB" as the new
								' LDCHost.
								While RemoteSCADAHostingNodeName.ToUpper().Contains("_SUBNODE_")
									Dim NodeIndex As Integer = RemoteSCADAHostingNodeName.IndexOf("_SUBNODE_", StringComparison.OrdinalIgnoreCase)
									Dim RemoteNodeName As String = RemoteSCADAHostingNodeName.Substring(0, NodeIndex).Replace("<dot>", ".").Replace("<DOT>", ".")
									RemoteSCADAHostingNodeName = RemoteSCADAHostingNodeName.Remove(0, NodeIndex + 9)

									' When the remainder is this literal marker, the packet is
									' downgraded to version 1 with its hosting fields cleared, so
									' the next node treats it as a plain local request.
									If RemoteSCADAHostingNodeName.ToUpper() = "LIVE DATA CLOUD NOT USED" Then
										OPCItem.Version = 1
										OPCItem.LDCHost = ""
										OPCItem.LDCMode = BrilaRel.OASPacket._LDCMode.NotUsed
										OPCItem.SendingGUID = ""
									Else
										OPCItem.LDCHost = RemoteSCADAHostingNodeName

									End If

									' A Nothing result is treated as the node being unreachable.
									Dim iOPCSs As BrilaRel.IOPCWCF = GetWCFZalreZo(RemoteNodeName, "", False)

									If iOPCSs IsNot Nothing Then
										Try
											Dim mstream As New IO.MemoryStream
											ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(mstream, OPCItem)

											Dim bytes As Byte() = mstream.ToArray()

											' The request is re-serialized with the rewritten
											' fields and sent with the service credentials. The
											' remote reply bytes are returned to the caller
											' unchanged.
											Dim response() As Byte = iOPCSs.SecureBrilaRel(bytes, ServiceUserName, EncryptedServicePassword, True)
											Return response

										Catch ex As Exception
											If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Had to abort a Live Data Cloud call. Forwarding node need to be OAS Version 17.0.0.0 or greater.  Network Node: " & RemoteNodeName & " call failed.")
											Return Nothing
										End Try
									Else
										If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Had to abort a Live Data Cloud call.  Network Node: " & RemoteNodeName & " was not reachable.")
										Return Nothing
									End If
								End While
							Else
								' The packet is serialized after the mode and SendingGUID rewrite
								' above, so the queued copy carries the return GUID.
								Dim mStream As New IO.MemoryStream()
								ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(mStream, OPCItem)
								Dim packet() As Byte = mStream.ToArray()

								' The event is registered under FunctionName before the packet is
								' enqueued, so it already exists by the time the request can be
								' sent.
								Dim localMRE As New ManualResetEventSlim(False)
								SyncLock m_RemoteSCADAMREs
									m_RemoteSCADAMREs(FunctionName) = localMRE
								End SyncLock

								SyncLock OASLDC.RemoteSCADAHostingSendQueue
									OASLDC.RemoteSCADAHostingSendQueue.Enqueue(New ClassRemoteSCADASend(RemoteSCADAHostingNodeName, FunctionName, packet, False))
								End SyncLock

								' We will wait for 60 times the WatchDogRate.
								Dim MaxTimeoutMilliseconds = ClientWatchDogRate * 100 * 60
								' Waits ClientWatchDogRate × 60000 ms; for example, a rate of 5
								' gives 300000 ms, or five minutes. The wait result is ignored,
								' and the table lookup below decides the outcome.
								localMRE.Wait(ClientWatchDogRate * 1000 * 60)

								' The event entry is removed whether the wait was signalled or
								' timed out.
								SyncLock m_RemoteSCADAMREs
									m_RemoteSCADAMREs.Remove(FunctionName)
								End SyncLock

								' A present response is removed as it is read, so each reply is
								' consumed once and returned as a byte array.
								SyncLock OASLDC.RemoteSCADAHostingResponseHashtable
									If OASLDC.RemoteSCADAHostingResponseHashtable.ContainsKey(FunctionName) Then
										Dim kv = OASLDC.RemoteSCADAHostingResponseHashtable(FunctionName)
										OASLDC.RemoteSCADAHostingResponseHashtable.Remove(FunctionName)
										Return CType(kv, Byte())
									End If
								End SyncLock

								If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Had to abort a long pending call to a Live Data Cloud node.  No response from data source node within 60 times the ClientWatchdog time (Default 5 minutes).")
								' Add it to the list of lost returns
								SyncLock OASLDC.RemoteSCADAHostingResponsesThatDidNotReturn
									' A timed-out GUID is recorded with the current UTC time, and
									' the ContainsKey check keeps a single entry per GUID.
									If OASLDC.RemoteSCADAHostingResponsesThatDidNotReturn.ContainsKey(FunctionName) = False Then
										OASLDC.RemoteSCADAHostingResponsesThatDidNotReturn.Add(FunctionName, DateTime.UtcNow)
									End If
								End SyncLock
								Return Nothing
							End If


						End If
					Catch ex As Exception
						' Any failure while relaying or waiting is logged and returns Nothing.
						If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Live Data Cloud relay failed. Exception: " & ex.Message)
						Return Nothing

					End Try


				End If

				' Get our function name from our command number.
				CommandStr = OPCItem.CommandNumber.ToString ' MAKING THE METHOD NAME WHAT IS PASSED IN IS THE NEW TECH!!!!

				' The command number, as a string, becomes the command name. The offset is 0 and
				' there is no object array because the payload travels in DataAsBytes.
				Return localSecureWCFOPCSystemsAsBytes(0, CommandStr, Nothing, RemoteSCADAHosting, RemoteSCADAHostingNodeName, True, OPCItem.DataAsBytes, OnlyAllowGetVersion, UseAB, A, B, InstanceID)


			Else
				' legacy path.

				Dim ByteConvertOffset As Integer = 0
				' In the legacy layout, objects(0) is the version. For version 2 or later, slots 1
				' to 3 hold the mode, the node name and a GUID slot, and the command follows at
				' slot 4.
				Dim objects() As Object = ClassByteConvert.FromByte(byteArray)

				If CInt(objects(0)) >= 2 Then

					Dim myGuid As Guid = Guid.NewGuid()
					FunctionName = myGuid.ToString()

					' An offset of 3 skips the three hosting slots, so the command is read from
					' slot 4 instead of slot 1.
					ByteConvertOffset = 3

					RemoteSCADAHosting = objects(1)
					RemoteSCADAHostingNodeName = objects(2)

					Try

						If RemoteSCADAHosting = 1 Then
							Dim IsSubNode As Boolean = False
							If RemoteSCADAHostingNodeName.ToUpper.Contains("SUBNODE_") Then
								IsSubNode = True
							End If

							If IsSubNode Then
								' Numeric mode codes are written into slot 1: 1 when chaining, and
								' 2 with the GUID placed in slot 3 otherwise.
								objects(1) = 1
							Else
								objects(1) = 2
								objects(3) = FunctionName
							End If


							Dim WatchDogTime As DateTime = DateTime.UtcNow
							If IsSubNode Then
								While RemoteSCADAHostingNodeName.ToUpper.Contains("_SUBNODE_")
									Dim NodeIndex As Integer = RemoteSCADAHostingNodeName.IndexOf("_SUBNODE_", StringComparison.OrdinalIgnoreCase)
									Dim RemoteNodeName As String = RemoteSCADAHostingNodeName.Substring(0, NodeIndex).Replace("<dot>", ".").Replace("<DOT>", ".")
									RemoteSCADAHostingNodeName = RemoteSCADAHostingNodeName.Remove(0, NodeIndex + 9)

									If RemoteSCADAHostingNodeName.ToUpper = "LIVE DATA CLOUD NOT USED" Then
										' For a downgrade, elements from index 4 shift down by 3
										' and the last three slots are cleared. For example,
										' [2,1,name,guid,cmd,p1,p2] becomes
										' [1,cmd,p1,p2,Nothing,Nothing,Nothing].
										objects(0) = 1

										For i As Integer = 4 To objects.GetLength(0) - 1
											objects(i - 3) = objects(i)
										Next

										For i As Integer = objects.GetLength(0) - 3 To objects.GetLength(0) - 1
											objects(i) = Nothing
										Next
									Else
										objects(2) = RemoteSCADAHostingNodeName

									End If

									Dim iOPCSs As BrilaRel.IOPCWCF = GetWCFZalreZo(RemoteNodeName, "", False)

									If iOPCSs IsNot Nothing Then
										Try
											' The decoded response is discarded and only the raw
											' bytes are returned. An exception from the call or
											' the decode goes to the Catch below.
											Dim response() As Byte = iOPCSs.SecureOPCSystems(ClassByteConvert.ToByte(objects))
											ClassByteConvert.FromByte(response)
											Return response

										Catch ex As Exception
											If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Had to abort a Live Data Cloud call.  Network Node: " & RemoteNodeName & " call failed.")
											Return Nothing
										End Try
									Else
										If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Had to abort a Live Data Cloud call.  Network Node: " & RemoteNodeName & " was not reachable.")
										Return Nothing
									End If
								End While
							Else
								Dim packet() As Byte = ClassByteConvert.ToByte(objects)

								Dim localMRE As New ManualResetEventSlim(False)
								SyncLock m_RemoteSCADAMREs
									m_RemoteSCADAMREs(FunctionName) = localMRE
								End SyncLock

								SyncLock OASLDC.RemoteSCADAHostingSendQueue
									' The final True marks the queued packet as legacy format,
									' where the protobuf path passes False.
									OASLDC.RemoteSCADAHostingSendQueue.Enqueue(New ClassRemoteSCADASend(RemoteSCADAHostingNodeName, FunctionName, packet, True))
								End SyncLock

								' We will wait for 60 times the WatchDogRate.
								Dim MaxTimeoutMilliseconds = ClientWatchDogRate * 100 * 60
								localMRE.Wait(ClientWatchDogRate * 1000 * 60)

								SyncLock m_RemoteSCADAMREs
									m_RemoteSCADAMREs.Remove(FunctionName)
								End SyncLock

								SyncLock OASLDC.RemoteSCADAHostingResponseHashtable
									If OASLDC.RemoteSCADAHostingResponseHashtable.ContainsKey(FunctionName) Then
										Dim kv = OASLDC.RemoteSCADAHostingResponseHashtable(FunctionName)
										OASLDC.RemoteSCADAHostingResponseHashtable.Remove(FunctionName)
										Return CType(kv, Byte())
									End If
								End SyncLock

								If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Had to abort a long pending call to a Live Data Cloud node.  No response from data source node within 60 times the ClientWatchdog time (Default 5 minutes).")
								' Add it to the list of lost returns
								SyncLock OASLDC.RemoteSCADAHostingResponsesThatDidNotReturn
									If OASLDC.RemoteSCADAHostingResponsesThatDidNotReturn.ContainsKey(FunctionName) = False Then
										OASLDC.RemoteSCADAHostingResponsesThatDidNotReturn.Add(FunctionName, DateTime.UtcNow)
									End If
								End SyncLock
								Return Nothing
							End If


						End If
					Catch ex As Exception
						If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Live Data Cloud relay failed. Exception: " & ex.Message)
						Return Nothing
					End Try

				End If


				' Get our function name from our command number.
				CommandStr = objects(1 + ByteConvertOffset)

				Return localSecureWCFOPCSystemsAsBytes(ByteConvertOffset, CommandStr, objects, RemoteSCADAHosting, RemoteSCADAHostingNodeName, False, Nothing, OnlyAllowGetVersion, UseAB, A, B, InstanceID)

			End If


		Catch ex As Exception
			If OASLogs.m_LogErrors Then OASLogs.LogError("SecureWCFOPCSystems: Invalid message received: Exception: " & ex.Message)
			Return Nothing
		End Try

	End Function


	''' <summary>
	''' Adapts the result of localSecureWCFOPCSystems to bytes. Protobuf results come back already
	''' as bytes, while legacy results are object arrays packed with ClassByteConvert.ToByte. The
	''' last argument passed on is always False.
	''' </summary>
	Private Shared Function localSecureWCFOPCSystemsAsBytes(objectArrayOffset As Integer, CommandName As String, objectArray() As Object, RemoteSCADAHosting As Integer, RemoteSCADAHostingNodeName As String, UseProtobuf As Boolean, ProtobufData As Byte(), OnlyAllowGetVersion As Boolean, UseAB As Boolean, A As String, B As String, InstanceID As String) As Byte()

		If UseProtobuf Then

			Dim rawbytes As Byte() = localSecureWCFOPCSystems(objectArrayOffset, CommandName, objectArray, RemoteSCADAHosting, RemoteSCADAHostingNodeName, UseProtobuf, ProtobufData, OnlyAllowGetVersion, UseAB, A, B, InstanceID, False)

			Return rawbytes
		Else

			Dim retObj = localSecureWCFOPCSystems(objectArrayOffset, CommandName, objectArray, RemoteSCADAHosting, RemoteSCADAHostingNodeName, UseProtobuf, ProtobufData, OnlyAllowGetVersion, UseAB, A, B, InstanceID, False)

			' A Nothing result from the legacy path passes through as Nothing instead of being
			' packed.
			If retObj Is Nothing Then
				Return Nothing
			End If

			Return ClassByteConvert.ToByte(CType(retObj, Object()))
		End If


	End Function

End Class
