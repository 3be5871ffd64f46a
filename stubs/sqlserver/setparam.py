#!/usr/bin/python3
"""Writes string values under HKLM\\Software\\TelmeRix\\Plus\\Parametri in Mono's file registry.

Usage: MONO_REGISTRY_PATH=DIR /usr/bin/python3 setparam.py NAME VALUE [NAME VALUE ...]
(Mono keeps that key in DIR/LocalMachine/software/telmerix/plus/parametri/values.xml.)
"""
import os
import sys
import xml.etree.ElementTree as ET

folder = os.path.join(os.environ["MONO_REGISTRY_PATH"], "LocalMachine", "software", "telmerix", "plus", "parametri")
path = os.path.join(folder, "values.xml")
os.makedirs(folder, exist_ok=True)
root = ET.parse(path).getroot() if os.path.exists(path) else ET.Element("values")
for name, value in zip(sys.argv[1::2], sys.argv[2::2]):
    for old in [v for v in root if v.get("name").lower() == name.lower()]:
        root.remove(old)
    ET.SubElement(root, "value", name=name, type="string").text = value
ET.ElementTree(root).write(path, encoding="utf-8")
