Option Strict Off
Option Explicit On

Imports System.IO.BACnet
Imports System.Threading.Tasks

Namespace BACnetDriver

    ' The contract the service depends on for access to a BACnet network.
    Public Interface IBACnetClient

        ' One-shot "tell me who is there": Who-Is sent now; the replies surface through IAmReceived.
        Sub WhoIs(
            lowLimit As Integer,
            highLimit As Integer
        )

        ' Multi-property read of one device in one exchange.
        Function ReadPropertyMultipleAsync(
            address As BacnetAddress,
            specs As IList(Of BacnetReadAccessSpecification),
            timeoutMs As Integer,
            retries As Integer
        ) As Task(Of IList(Of BacnetReadAccessResult))

        ' One single property.
        Function ReadPropertyAsync(
            address As BacnetAddress,
            objectId As BacnetObjectId,
            propertyId As UInteger,
            arrayIndex As UInteger,
            timeoutMs As Integer,
            retries As Integer
        ) As Task(Of IList(Of BacnetValue))

        ' One property write at a priority.
        Function WritePropertyAsync(
            address As BacnetAddress,
            objectId As BacnetObjectId,
            propertyId As UInteger,
            values As IList(Of BacnetValue),
            priority As Byte,
            arrayIndex As UInteger,
            timeoutMs As Integer,
            retries As Integer
        ) As Task

        ' Create (cancel = false) or cancel (cancel = true) a COV subscription.
        Function SubscribeCovAsync(
            address As BacnetAddress,
            objectId As BacnetObjectId,
            subscriberProcessId As UInteger,
            cancel As Boolean,
            lifetimeSeconds As UInteger,
            timeoutMs As Integer,
            retries As Integer
        ) As Task

        ' I-Am replies.
        Event IAmReceived As BACnetIAmHandler

        ' COV notifications.
        Event CovReceived As BACnetCovHandler

    End Interface

End Namespace
