#!/usr/bin/env python3
"""Stand-in for Microsoft SQL Server, so that XML2SQL's Load to SQL-Server runs on a machine without one.

It speaks just enough TDS to Mono's System.Data.SqlClient (no TLS; any SQL login is accepted) for what
Form1's update subs send: the plain SELECT, SqlCommandBuilder's schema query wrapped in SET FMTONLY, and
the INSERTs sent through sp_executesql. The tables live in a SQLite file and python3's sqlite3 does the
SQL work; what SQLite refuses reaches the program as a SqlException with SQLite's message. A new database
file gets the staging tables of src/IL_Staging.sql.

Usage: python3 stubs/sqlserver.py [--port 1433] [--db edoka.sqlite]
"""
import argparse
import os
import re
import socketserver
import sqlite3
import struct

SCHEMA = os.path.join(os.path.dirname(os.path.abspath(__file__)), "..", "src", "IL_Staging.sql")
COLLATION = b"\x09\x04\xd0\x00\x34"


def b_varchar(text):
    return struct.pack("<B", len(text)) + text.encode("utf-16-le")


def us_varchar(text):
    return struct.pack("<H", len(text)) + text.encode("utf-16-le")


def token(kind, body):
    return struct.pack("<BH", kind, len(body)) + body


def done(status=0, rows=0, kind=0xFD, command=0):
    return struct.pack("<BHHQ", kind, status, command, rows)


def error(message):
    body = struct.pack("<iBB", 50000, 1, 16) + us_varchar(message) + b_varchar("sqlserver.py") + b_varchar("")
    return token(0xAA, body + struct.pack("<i", 1))


def prelogin():
    options = [(0x00, bytes([14, 0, 0, 0, 0, 0])), (0x01, b"\x02"), (0x02, b"\x00"), (0x04, b"\x00")]
    head, data = b"", b""
    for kind, value in options:
        head += struct.pack(">BHH", kind, 5 * len(options) + 1 + len(data), len(value))
        data += value
    return head + b"\xff" + data


LOGIN = (token(0xAD, b"\x01\x74\x00\x00\x04" + b_varchar("sqlserver.py") + bytes([14, 0, 0, 0]))
         + b"\xe3\x08\x00\x07\x05" + COLLATION + b"\x00" + done())


def result(cursor, sql, with_rows):
    """COLMETADATA, the base table (TABNAME, COLINFO) that SqlCommandBuilder needs, and the rows."""
    names = [column[0] for column in cursor.description]
    table = re.search(r"\bfrom\s+\[?(\w+)", sql, re.I)
    out = struct.pack("<BH", 0x81, len(names))
    for name in names:
        out += struct.pack("<IHBH", 0, 0x0009, 0xE7, 8000) + COLLATION + b_varchar(name)
    out += token(0xA4, b"\x01" + us_varchar(table.group(1) if table else ""))
    out += token(0xA5, b"".join(struct.pack("<BBB", number, 1, 0) for number in range(1, len(names) + 1)))
    rows = cursor.fetchall() if with_rows else []
    for row in rows:
        out += b"\xd1"
        for value in row:
            data = None if value is None else str(value).encode("utf-16-le")
            out += b"\xff\xff" if data is None else struct.pack("<H", len(data)) + data
    return out, len(rows)


class Connection(socketserver.BaseRequestHandler):
    def handle(self):
        self.db = sqlite3.connect(self.server.db, isolation_level=None)
        self.fmtonly = False
        try:
            while True:
                kind, status, data = self.receive()
                if status & 0x08:  # the first request on a reused pooled connection
                    self.fmtonly = False
                if kind == 0x12:
                    self.send(prelogin())
                elif kind == 0x10:
                    self.send(LOGIN)
                elif kind == 0x01:
                    self.send(self.batch(data[struct.unpack_from("<I", data)[0]:].decode("utf-16-le")))
                elif kind == 0x03:
                    self.send(self.rpc(data, struct.unpack_from("<I", data)[0] + 6))
                else:
                    self.send(error("unsupported request") + done(0x0002))
        except (EOFError, ConnectionError):
            pass
        finally:
            self.db.close()

    def read(self, size):
        data = b""
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                raise EOFError
            data += chunk
        return data

    def receive(self):
        kind, first, message, status = None, None, b"", 0
        while not status & 0x01:
            kind, status, length = struct.unpack(">BBH4x", self.read(8))
            first = status if first is None else first
            message += self.read(length - 8)
        return kind, first, message

    def send(self, reply, size=4096):
        chunks = [reply[i:i + size - 8] for i in range(0, len(reply), size - 8)] or [b""]
        for number, chunk in enumerate(chunks, 1):
            last = number == len(chunks)
            self.request.sendall(struct.pack(">BBHHBB", 0x04, last, len(chunk) + 8, 0, number % 256, 0) + chunk)

    def batch(self, sql):
        reply = b""
        parts = re.split(r"(SET\s+\w+\s+(?:ON|OFF))\s*;?", sql, flags=re.I)
        for number, part in enumerate(parts):
            if number % 2:
                _, option, value = part.upper().split()
                if option == "FMTONLY":
                    self.fmtonly = value == "ON"
            elif part.strip(" ;\t\r\n"):
                try:
                    cursor = self.db.execute(part)
                except sqlite3.Error as e:
                    return reply + error(str(e)) + done(0x0002)
                if cursor.description:
                    tokens, rows = result(cursor, part, not self.fmtonly)
                else:
                    tokens, rows = b"", max(cursor.rowcount, 0)
                reply += tokens + done(0x0011, rows)
        return reply + done()

    def rpc(self, data, position):
        """sp_executesql: the statement, its declarations, then @p1, @p2, ... as nvarchar."""
        values = []
        while position < len(data):
            length = data[position]
            name = data[position + 1:position + 1 + 2 * length].decode("utf-16-le")
            maxlen = struct.unpack_from("<H", data, position + 3 + 2 * length)[0]
            position += 10 + 2 * length  # name, status, E7, maxlen and collation
            if maxlen == 0xFFFF:  # nvarchar(max): a total length, then chunks up to an empty one
                value, total = b"", struct.unpack_from("<Q", data, position)[0]
                position += 8
                while total != 0xFFFFFFFFFFFFFFFF:
                    size = struct.unpack_from("<I", data, position)[0]
                    value += data[position + 4:position + 4 + size]
                    position += 4 + size
                    if not size:
                        break
                value = None if total == 0xFFFFFFFFFFFFFFFF else value
            else:
                size = struct.unpack_from("<H", data, position)[0]
                value = None if size == 0xFFFF else data[position + 2:position + 2 + size]
                position += 2 + (0 if value is None else size)
            values.append((name, None if value is None else value.decode("utf-16-le")))
        try:
            cursor = self.db.execute(values[0][1], {name[1:]: value for name, value in values[2:]})
        except sqlite3.Error as e:
            return error(str(e)) + done(0x0002, kind=0xFE)
        return done(0x0011, cursor.rowcount, 0xFF, 0xC3) + b"\x79" + bytes(4) + done(0, 0, 0xFE, 0xE0)


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    parser = argparse.ArgumentParser(description="SQL Server stand-in for XML2SQL")
    parser.add_argument("--port", type=int, default=1433)
    parser.add_argument("--db", default="edoka.sqlite", help="SQLite file; a new one gets the staging tables")
    args = parser.parse_args()
    if not os.path.exists(args.db):
        with sqlite3.connect(args.db) as db, open(SCHEMA, encoding="utf-8") as schema:
            db.executescript(schema.read())
    server = Server(("127.0.0.1", args.port), Connection)
    server.db = args.db
    print(f"listening on 127.0.0.1:{args.port}", flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
