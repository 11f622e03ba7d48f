#!/usr/bin/env python3
"""Stand-in for SQL Server (stubs/sqlserver), for SQLServerAccess and its tests.

A TDS 7.4 server on 127.0.0.1 that speaks as much of the protocol as Mono's SqlClient uses and
hands every statement to SQLite, on the database file named on the command line:

    python3 stubs/sqlserver/tds_server.py PORT DATABASE_FILE

It is not SQL Server: the SQL is SQLite's, any login is taken, and nothing is encrypted (PRELOGIN
answers ENCRYPT_NOT_SUP, so connection strings carry Encrypt=false). A batch
"CREATE PROCEDURE name [parameters] AS statements" stores the statements in the database; an RPC
by that name runs them with the call's parameters, which bind by name (@Name).
"""
import datetime
import re
import socketserver
import sqlite3
import struct
import sys

PACKET_SIZE = 4096
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # Latin1_General_CI_AS
SP_EXECUTESQL = 10
CREATE_PROCEDURE = re.compile(r"^\s*CREATE\s+PROC(?:EDURE)?\s+([\w.\[\]]+)(.*?)\bAS\b(.*)$", re.I | re.S)
# DONE status bits, and the tokens that carry them
DONE_MORE, DONE_ERROR, DONE_COUNT, DONE_ATTN = 0x1, 0x2, 0x10, 0x20
DONE, DONEPROC, DONEINPROC = 0xFD, 0xFE, 0xFF


def b_varchar(text):
    data = text.encode("utf-16-le")
    return bytes([len(data) // 2]) + data


def us_varchar(text):
    data = text.encode("utf-16-le")
    return struct.pack("<H", len(data) // 2) + data


def token_with_length(token, body):
    return struct.pack("<BH", token, len(body)) + body


def done(token=DONE, status=0, count=None, command=0):
    if count is not None:
        status |= DONE_COUNT
    return struct.pack("<BHHQ", token, status, command, count or 0)


def error(message):
    body = struct.pack("<iBB", 50000, 1, 16) + us_varchar(message) + b_varchar("tds_server") + b_varchar("")
    return token_with_length(0xAA, body + struct.pack("<i", 1))


def prelogin_answer():
    # VERSION 14.0, ENCRYPTION not supported, INSTOPT, THREADID, MARS off
    options = [(0, bytes([14, 0, 0, 0, 0, 0])), (1, b"\x02"), (2, b"\x00"), (3, bytes(4)), (4, b"\x00")]
    head, data = b"", b""
    for option, value in options:
        head += struct.pack(">BHH", option, 5 * len(options) + 1 + len(data), len(value))
        data += value
    return head + b"\xff" + data


def login_answer(login):
    offset, chars = struct.unpack_from("<HH", login, 68)
    database = login[offset:offset + 2 * chars].decode("utf-16-le") or "master"
    return (token_with_length(0xE3, bytes([1]) + b_varchar(database) + b_varchar("master"))
            + token_with_length(0xE3, bytes([7, 5]) + COLLATION + b"\x00")
            + token_with_length(0xE3, bytes([4]) + b_varchar(str(PACKET_SIZE)) + b_varchar(str(PACKET_SIZE)))
            + token_with_length(0xAD, b"\x01" + bytes([0x74, 0, 0, 4]) + b_varchar("tds_server") + bytes([14, 0, 0, 0]))
            + done())


class Reader:
    def __init__(self, data):
        self.data, self.pos = data, 0

    def take(self, size):
        self.pos += size
        return self.data[self.pos - size:self.pos]

    def unpack(self, fmt):
        return struct.unpack("<" + fmt, self.take(struct.calcsize("<" + fmt)))[0]

    def text(self, chars):
        return self.take(2 * chars).decode("utf-16-le")

    def skip_all_headers(self):
        self.pos = struct.unpack_from("<I", self.data, 0)[0]

    def plp(self):
        if self.unpack("Q") == 0xFFFFFFFFFFFFFFFF:
            return None
        chunks = []
        while (size := self.unpack("I")) != 0:
            chunks.append(self.take(size))
        return b"".join(chunks)

    def value(self):
        """One parameter's TYPE_INFO and value, as the Python value SQLite binds."""
        kind = self.unpack("B")
        if kind in (0x26, 0x68, 0x6D, 0x6F):  # INTN, BITN, FLTN, DATETIMN
            self.unpack("B")
            raw = self.take(self.unpack("B"))
            if not raw:
                return None
            if kind == 0x26:
                return int.from_bytes(raw, "little", signed=True)
            if kind == 0x68:
                return int(raw[0] != 0)
            if kind == 0x6D:
                return struct.unpack("<d" if len(raw) == 8 else "<f", raw)[0]
            days, ticks = struct.unpack("<iI", raw)  # days since 1900-01-01, 1/300 seconds
            return str(datetime.datetime(1900, 1, 1) + datetime.timedelta(days=days, seconds=ticks / 300))
        if kind in (0xE7, 0xA5):  # NVARCHAR, VARBINARY
            max_size = self.unpack("H")
            if kind == 0xE7:
                self.take(5)
            if max_size == 0xFFFF:
                raw = self.plp()
            else:
                size = self.unpack("H")
                raw = None if size == 0xFFFF else self.take(size)
            return raw.decode("utf-16-le") if raw is not None and kind == 0xE7 else raw
        raise ValueError("parameter type 0x%02X is not handled by the stand-in" % kind)


def column_kind(values):
    values = [v for v in values if v is not None]
    if values and all(isinstance(v, int) for v in values):
        return "int" if all(-2 ** 31 <= v < 2 ** 31 for v in values) else "bigint"
    if values and all(isinstance(v, (int, float)) for v in values):
        return "float"
    return "binary" if values and all(isinstance(v, bytes) for v in values) else "text"


TYPE_INFO = {"int": b"\x26\x04", "bigint": b"\x26\x08", "float": b"\x6d\x08",
             "text": b"\xe7\xff\xff" + COLLATION, "binary": b"\xa5\xff\xff"}
FIXED_FORMAT = {"int": "i", "bigint": "q", "float": "d"}


def column_value(kind, value):
    if kind in FIXED_FORMAT:
        return b"\x00" if value is None else struct.pack("<B" + FIXED_FORMAT[kind], struct.calcsize(FIXED_FORMAT[kind]), value)
    if value is None:
        return b"\xff" * 8
    data = value if isinstance(value, bytes) else str(value).encode("utf-16-le")
    return struct.pack("<Q", len(data)) + (struct.pack("<I", len(data)) + data if data else b"") + bytes(4)


def result_set(names, rows):
    kinds = [column_kind(column) for column in (zip(*rows) if rows else [[]] * len(names))]
    tokens = struct.pack("<BH", 0x81, len(names))
    for name, kind in zip(names, kinds):
        tokens += struct.pack("<IH", 0, 1) + TYPE_INFO[kind] + b_varchar(name)
    for row in rows:
        tokens += b"\xd1" + b"".join(column_value(kind, value) for kind, value in zip(kinds, row))
    return tokens


def split_statements(sql):
    statements, current = [], ""
    for piece in sql.split(";"):
        current += piece
        if sqlite3.complete_statement(current + ";"):
            statements.append(current)
            current = ""
        else:
            current += ";"
    return [s for s in statements + [current] if s.strip()]


def procedure_name(name):
    return re.sub(r"^dbo\.", "", name.replace("[", "").replace("]", ""), flags=re.I).lower()


class TdsConnection(socketserver.BaseRequestHandler):
    def setup(self):
        self.db = sqlite3.connect(self.server.database, timeout=30, isolation_level=None, check_same_thread=False)
        self.db.execute("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY, body TEXT NOT NULL)")

    def finish(self):
        self.db.close()

    def read_exact(self, size):
        data = b""
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                return None
            data += chunk
        return data

    def read_message(self):
        payload = b""
        while True:
            header = self.read_exact(8)
            if header is None:
                return None, None
            kind, status, length = struct.unpack(">BBH", header[:4])
            payload += self.read_exact(length - 8)
            if status & 1:
                return kind, payload

    def send(self, data):
        size = PACKET_SIZE - 8
        chunks = [data[i:i + size] for i in range(0, len(data), size)] or [b""]
        for number, chunk in enumerate(chunks, 1):
            status = 1 if number == len(chunks) else 0
            self.request.sendall(struct.pack(">BBHHBB", 4, status, len(chunk) + 8, 0, number % 256, 0) + chunk)

    def handle(self):
        while True:
            kind, payload = self.read_message()
            if kind is None:
                return
            if kind == 0x12:
                self.send(prelogin_answer())
            elif kind == 0x10:
                self.send(login_answer(payload))
            elif kind == 0x01:
                reader = Reader(payload)
                reader.skip_all_headers()
                self.send(self.run(reader.data[reader.pos:].decode("utf-16-le"), {}, DONE))
            elif kind == 0x03:
                self.send(self.rpc(Reader(payload)))
            elif kind == 0x06:
                self.send(done(status=DONE_ATTN))
            else:
                self.send(error("packet type 0x%02X is not handled by the stand-in" % kind) + done(status=DONE_ERROR))

    def rpc(self, reader):
        try:
            reader.skip_all_headers()
            size = reader.unpack("H")
            procedure = reader.unpack("H") if size == 0xFFFF else reader.text(size)
            reader.unpack("H")
            parameters = []
            while reader.pos < len(reader.data):
                name = reader.text(reader.unpack("B"))
                reader.unpack("B")
                parameters.append((name.lstrip("@"), reader.value()))
            if procedure == SP_EXECUTESQL:
                sql, parameters = parameters[0][1], parameters[2:]
            elif isinstance(procedure, str):
                row = self.db.execute("SELECT body FROM __procedures WHERE name = ?", (procedure_name(procedure),)).fetchone()
                if row is None:
                    raise ValueError("Could not find stored procedure '%s'." % procedure)
                sql = row[0]
            else:
                raise ValueError("procedure id %d is not handled by the stand-in" % procedure)
        except (ValueError, struct.error, sqlite3.Error) as ex:
            return error(str(ex)) + done(DONEPROC, DONE_ERROR)
        tokens = self.run(sql, dict(parameters), DONEINPROC)
        failed = tokens.endswith(done(DONEINPROC, DONE_ERROR))
        return tokens + b"\x79" + struct.pack("<i", 0) + done(DONEPROC, DONE_ERROR if failed else 0)

    def run(self, sql, parameters, done_token):
        tokens = b""
        procedure = CREATE_PROCEDURE.match(sql)
        statements = [] if procedure else split_statements(sql)
        try:
            if procedure:
                self.db.execute("INSERT INTO __procedures (name, body) VALUES (?, ?)",
                                (procedure_name(procedure.group(1)), procedure.group(3)))
            for number, statement in enumerate(statements, 1):
                more = DONE_MORE if number < len(statements) or done_token != DONE else 0
                cursor = self.db.execute(statement, parameters)
                if cursor.description:
                    rows = cursor.fetchall()
                    tokens += result_set([d[0] for d in cursor.description], rows)
                    tokens += done(done_token, more, len(rows), 0xC1)
                else:
                    tokens += done(done_token, more, cursor.rowcount if cursor.rowcount >= 0 else None, 0xC3)
        except (sqlite3.Error, ValueError, OverflowError) as ex:
            return tokens + error(str(ex)) + done(done_token, DONE_ERROR)
        return tokens if statements else tokens + done(done_token, DONE_MORE if done_token != DONE else 0)


class TdsServer(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


if __name__ == "__main__":
    server = TdsServer(("127.0.0.1", int(sys.argv[1])), TdsConnection)
    server.database = sys.argv[2]
    server.serve_forever()
