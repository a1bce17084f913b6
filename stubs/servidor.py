#!/usr/bin/env python3
"""Stand-in for the Ruptela (8011) and Teltonika (8012) telematics servers, not the real ones.

Listens on 127.0.0.1, reads the client's frames (4-byte big-endian length, then the UTF-8 text
"acc=...&...", its values URL-encoded) and answers in plain text. It accepts the one account given
on its command line. With --comandos it plays the vehicle's side of a download: each line
"PORT command" of that file is sent in order to each client logged in on that port; after atr and
apdu lines it waits for the client's answer and prints it with its port."""
import argparse
import socket
import threading
import time
from urllib.parse import parse_qsl

ESPERAN_RESPUESTA = ("atr", "atrTeltonika", "apdu", "apduTeltonika")


def recibir(conexion, longitud):
    datos = b""
    while len(datos) < longitud:
        parte = conexion.recv(longitud - len(datos))
        if not parte:
            return None
        datos += parte
    return datos


def leer_trama(conexion):
    cabecera = recibir(conexion, 4)
    texto = cabecera and recibir(conexion, int.from_bytes(cabecera, "big"))
    return None if texto is None else texto.decode("utf-8")


def campos(texto):
    return dict(parse_qsl(texto))


def atender(conexion, puerto, args, comandos):
    with conexion:
        texto = leer_trama(conexion)
        if not texto:
            return
        peticion = campos(texto)
        cuenta = peticion.get("user") == args.user and peticion.get("password") == args.password
        if peticion.get("acc") == "registrarTarjetaWindows" and puerto == 8011:
            respuesta = "ok;%s*%s" % (peticion.get("nombreTarjeta", ""), args.cliente) if cuenta else "error;"
            conexion.sendall(respuesta.encode("utf-8"))
            print(puerto, "registrarTarjetaWindows", peticion.get("numeroTarjetaEmpresa"), respuesta, flush=True)
        elif peticion.get("acc") == "conectar" and cuenta:
            conexion.sendall(b"connectok;Conectado a TachoDirect\n")
            print(puerto, "conectada", peticion.get("numeroTarjetaEmpresa"), flush=True)
            for comando in comandos.get(puerto, []):
                time.sleep(1)
                conexion.sendall((comando + "\n").encode("utf-8"))
                if comando.split(";")[0] in ESPERAN_RESPUESTA:
                    respuesta = leer_trama(conexion)
                    if respuesta is None:
                        return
                    print(puerto, respuesta, flush=True)
            while leer_trama(conexion) is not None:
                pass
        else:
            print(puerto, "rechazada", peticion.get("acc"), flush=True)


def escuchar(servidor, puerto, args, comandos):
    while True:
        conexion, _ = servidor.accept()
        threading.Thread(target=atender, args=(conexion, puerto, args, comandos), daemon=True).start()


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--user", required=True)
    parser.add_argument("--password", required=True)
    parser.add_argument("--cliente", required=True, help="the client's name sent back on registering")
    parser.add_argument("--comandos", help='file of lines "PORT command" sent to each logged-in client')
    args = parser.parse_args()
    comandos = {}
    if args.comandos:
        with open(args.comandos, encoding="utf-8") as fichero:
            for linea in fichero:
                if linea.strip():
                    puerto, comando = linea.strip().split(" ", 1)
                    comandos.setdefault(int(puerto), []).append(comando)
    for puerto in (8011, 8012):
        servidor = socket.create_server(("127.0.0.1", puerto))
        threading.Thread(target=escuchar, args=(servidor, puerto, args, comandos), daemon=True).start()
    print("escuchando en 127.0.0.1:8011 y 127.0.0.1:8012", flush=True)
    threading.Event().wait()


if __name__ == "__main__":
    main()
