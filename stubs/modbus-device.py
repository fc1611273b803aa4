"""Stand-in for the serial device that classmodBUS talks to: a Modbus RTU slave, node 1, on the
serial device given as the argument (one end of a socat pseudo-terminal pair). pymodbus frames,
checks the CRC and answers functions 3, 5, 6 and 16; requests for other nodes go unanswered.
Holding register n starts at the value n."""
import sys

from pymodbus.datastore import ModbusSequentialDataBlock, ModbusServerContext, ModbusSlaveContext
from pymodbus.server import StartSerialServer
from pymodbus.transaction import ModbusRtuFramer

store = ModbusSlaveContext(
    co=ModbusSequentialDataBlock(0, [0] * 501),
    hr=ModbusSequentialDataBlock(0, list(range(501))),
    zero_mode=True,
)
StartSerialServer(
    context=ModbusServerContext(slaves={1: store}, single=False),
    framer=ModbusRtuFramer,
    port=sys.argv[1],
    baudrate=9600,
)
